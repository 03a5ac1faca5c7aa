/*
 * Finds the output files that a Plus evaluation leaves in DirResultados and loads them into the
 * shared result objects. The ValidaArchivos* methods probe fixed file names and return an
 * ArchivosResultados whose path fields stay null for anything not found. The readers that take
 * that object then pull values from Excel workbooks through OLE DB, from XML through XmlDocument
 * and from shapefiles through DotSpatial. Summary figures go onto a Resultado passed by ref, and
 * per-row data is streamed into an IResultados sink. Several readers overwrite the inherited
 * FechaFinalizacion with a file's creation time, so the value left is from whichever of them ran
 * last. The Valida step has to run before any reader that takes an ArchivosResultados, because
 * those readers work only from the paths it found.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;
using Common = NorroRo.Common;

using CommonCalculo = NorroRo.Common.Resultados;
using NorroRo.Config;
using Microsoft.Extensions.Logging;
using DotSpatial.Data;
namespace NorroRo.Calculo.Resultados.Plus
{
    //Se implementa la forma de leer resultados para Plus, La clase esta implementada para implementar
    //la lectura de resultados regulatorios
    public class Resultados : ResultadosBase
    {
        /// <summary>
        /// Passes the logger to the base class. The catch blocks further down log through the
        /// inherited logger field, so failures in those methods are recorded there and are not
        /// rethrown.
        /// </summary>
        public Resultados(ILogger logger) : base(logger) {}
        /// <summary>
        /// Probes only the two message files. Result, shapefile and PML paths stay unset in the
        /// returned object, so it only serves callers that need notifications, warnings and errors.
        /// </summary>
        public override CommonCalculo.ArchivosResultados ValidaArchivosAnalisis()
        {
            // Every path field starts null and is filled only when its fixed file name exists in
            // DirResultados. An absent file leaves its field null, and the File.Exists and
            // IsNullOrEmpty checks in the readers treat that as nothing to read.
            CommonCalculo.ArchivosResultados archivos = new CommonCalculo.ArchivosResultados();
            //Revisa existencia de archivos de notificaciones y errores
            if (File.Exists(Path.Combine(DirResultados, "NotificacionesXML.xml")))
            {
                archivos.Notificaciones = Path.Combine(DirResultados, "NotificacionesXML.xml");
            }
            if (File.Exists(Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml")))
            {
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml");
            }

            // File.Exists returns false for a null path. With no notification file the date is not
            // touched, and FechaFinalizacion keeps whatever an earlier call left in it.
            if (File.Exists(archivos.Notificaciones))
            {
                //Se recupera la fecha de corte con la que se realizo la carga del archivo
                FechaFinalizacion = File.GetCreationTime(archivos.Notificaciones);
            }
            return archivos;
        }

        /// <summary>
        /// Builds the path set for an accumulation run. For each field the probes run in a fixed
        /// order, and every hit overwrites the previous one, so the last existing name wins. For
        /// example, with both ResultadosXML_SISMO.xml and Resultados Generales_SISMO.xlsx present,
        /// ResultadosSismo ends up as the .xlsx workbook.
        /// </summary>
        public override CommonCalculo.ArchivosResultados ValidaArchivosResultadosCumulos(Common.RAMO ramo, string suffix = "")
        {
            CommonCalculo.ArchivosResultados archivos = new CommonCalculo.ArchivosResultados();

            //Revisa existencia de archivos de notificaciones y errores
            if (File.Exists(Path.Combine(DirResultados, "NotificacionesXML.xml")))
            {
                archivos.Notificaciones = Path.Combine(DirResultados, "NotificacionesXML.xml");
            }
            if (File.Exists(Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml")))
            {
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml");
            }

            // RAMO.AMBOS enters both this block and the HIDRO block below, so one call can fill
            // the SISMO and HIDRO fields together.
            if (ramo == Common.RAMO.SISMO || ramo == Common.RAMO.AMBOS)
            {
                // The list is created whenever this branch runs, even if no grouping shapefile is
                // found. Callers therefore see an empty list rather than null, and
                // ResultadosZonasAgrupacion skips it through its Count check.
                archivos.AgrupacionSismo = new List<string>();
                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_SISMO.xml")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "ResultadosXML_SISMO.xml");
                }
                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_EARTHQUAKE.xml")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "ResultadosXML_EARTHQUAKE.xml");
                }
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_SISMO.xls")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_SISMO.xls");
                }
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_SISMO.xlsx")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_SISMO.xlsx");
                }
                // The .shp probes go to TecnicasSismo, which ResultadosTarifasTecnicas opens. The
                // English ProcAut_EARTHQUAKE name is checked second and wins when both spellings
                // exist.
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_SISMO.shp")))
                {
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_SISMO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp")))
                {
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_SISMO.xml")))
                {
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_SISMO.xml");
                }
                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_EARTHQUAKE.xml")))
                {
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_EARTHQUAKE.xml");
                }
                // Grouping shapefiles are added to the list, not overwritten. If both spellings
                // exist, both paths are kept, both files are read later and their zones are
                // appended into one list.
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGSISMO_Mexico.shp")))
                {
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AGSISMO_Mexico.shp"));
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Mexico.shp")))
                {
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Mexico.shp"));
                }
                // The date comes from whichever results file was chosen above, the last one found.
                // When none was found, the null path fails File.Exists and the date keeps its
                // previous value.
                if (File.Exists(archivos.ResultadosSismo))
                {
                    //Se recupera la fecha de corte con la que se realizo la carga del archivo
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosSismo);
                }
            }

            if (ramo == Common.RAMO.HIDRO || ramo == Common.RAMO.AMBOS)
            {
                archivos.AgrupacionHidro = new List<string>();
                // ResultadosHidroXML is a field separate from ResultadosHidro. RecuperaResultados
                // and RecuperaCumulos in this class read only ResultadosHidro, which in this
                // method is only ever given a workbook path.
                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_HIDRO.xml")))
                {
                    archivos.ResultadosHidroXML = Path.Combine(DirResultados, "ResultadosXML_HIDRO.xml");
                }
                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_HYDRO.xml")))
                {
                    archivos.ResultadosHidroXML = Path.Combine(DirResultados, "ResultadosXML_HYDRO.xml");
                }
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_HIDRO.xls")))
                {
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Resultados Generales_HIDRO.xls");
                }
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_HIDRO.xlsx")))
                {
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Resultados Generales_HIDRO.xlsx");
                }
                // Precedence for ResultadosHidro is the .xls, then the .xlsx, then the General
                // Results workbook, the last one found winning. That last name also makes
                // ReadExcelResultados switch to the English sheet names, because its path contains
                // "Results".
                if (File.Exists(Path.Combine(DirResultados, "General Results_Hydro.xlsx")))
                {
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "General Results_Hydro.xlsx");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HIDRO.shp")))
                {
                    archivos.TecnicasHidro = Path.Combine(DirResultados, "ProcAut_HIDRO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HYDRO.shp")))
                {
                    archivos.TecnicasHidro = Path.Combine(DirResultados, "ProcAut_HYDRO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_HIDRO.xml")))
                {
                    archivos.PMLHidro = Path.Combine(DirResultados, "DatosEvaluacion_HIDRO.xml");
                }
                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_HYDRO.xml")))
                {
                    archivos.PMLHidro = Path.Combine(DirResultados, "DatosEvaluacion_HYDRO.xml");
                }
                // Up to four grouping files can be collected: two spellings, each with and without
                // the extra underscore. Every one that exists is read by
                // ResultadosZonasAgrupacion, in the order added here.
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGHIDRO_Mexico.shp")))
                {
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AGHIDRO_Mexico.shp"));
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGHYDRO_Mexico.shp")))
                {
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AGHYDRO_Mexico.shp"));
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp")))
                {
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp"));
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp")))
                {
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp"));
                }
                // In AMBOS mode this runs after the SISMO block. When a HIDRO workbook exists, its
                // creation time replaces the SISMO date in FechaFinalizacion.
                if (File.Exists(archivos.ResultadosHidro))
                {
                    //Se recupera la fecha de corte con la que se realizo la carga del archivo
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
                }
            }

            

            return archivos;
        }

        /// <summary>
        /// Fills a ResultadoEvaluacion from fixed cells of a results workbook through the ACE OLE
        /// DB provider, which must be installed on the machine. Each value is one SELECT over a
        /// small range. The adapter opens and closes the connection itself around Fill when it is
        /// closed, so no explicit Open is needed.
        /// </summary>
        private void ReadExcelResultados(CommonCalculo.ResultadoEvaluacion resultado, string PathResultados, bool cumulo = false, Common.ESTATUS isRegulatorio = Common.ESTATUS.INACTIVO)
        {
            {
                //LECTURA DE DATOS DE CONEXION A EXCEL*********************************************************
                string connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + PathResultados + ";Extended Properties='Excel 12.0 Xml;HDR=NO'";
                //**********************************************************************************************

                string hojaCompleta = (PathResultados.Contains("Results") ? "Detailed General Results" : 
                    "Resultados Generales Completo");

                // Sheet names follow the file: a path containing "Results", such as "General
                // Results_Hydro.xlsx", uses the English sheet names and any other path uses the
                // Spanish ones. "Resultados" does not contain "Results", so Spanish file names
                // keep the Spanish sheets. The test looks at the whole path, directory names
                // included.
                string hojaGeneral = (PathResultados.Contains("Results") ? "General Results" : 
                    "Resultados Generales");

                using (OleDbConnection conn = new OleDbConnection(connectionString))
                {
                    DataTable table = new DataTable();
                    // HDR=NO makes the provider treat every cell as data, so Rows[0][0] is the
                    // first cell of the range. Here the range is D6:G6, but only D6 is kept, as
                    // FechaCorte.
                    OleDbCommand cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D6:G6]", hojaCompleta), conn);
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    // A range that comes back with no rows makes Rows[0] throw, and nothing in
                    // this method catches it. A malformed workbook therefore aborts the read, and
                    // the fields set so far stay on the object.
                    resultado.FechaCorte = table.Rows[0][0].ToString();

                    // Get the data in sheet2.
                    cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D5:D5]", hojaGeneral), conn);
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    // The evaluation date is taken from D5 of the general sheet, not from the
                    // detailed sheet used for FechaCorte.
                    resultado.FechaEvaluacion = table.Rows[0][0].ToString();

                    // Regulatory (non-INACTIVO) workbooks have their general sheet one row higher. Every cell
                    // read below is shifted up by one, for example C37 becomes C36 and D17:D18
                    // becomes D16:D17.
                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$C37:C37]", hojaGeneral), conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$C36:C36]", hojaGeneral), conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.Version = table.Rows[0][0].ToString();

                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D17:D18]", hojaGeneral), conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D16:D17]", hojaGeneral), conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.Prima_Total = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));
                    resultado.PML_Total = Convert.ToDouble(QuitaMoneda(table.Rows[1][0].ToString()));

                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {



                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$F17:F18]", hojaGeneral), conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$F16:F17]", hojaGeneral), conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    // Column F uses the same pattern: F17 feeds Prima_Retenida and F18 feeds
                    // PML_Retenido in the default layout, and F16 and F17 in the shifted layout.
                    resultado.Prima_Retenida = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));
                    resultado.PML_Retenido = Convert.ToDouble(QuitaMoneda(table.Rows[1][0].ToString()));

                    // Row 16 (row 15 when shifted) holds ValorAsegurado in column D and
                    // ValorRetenido in column F. They are read as two single-cell queries.
                    if (isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D16:D16]", hojaGeneral), conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D15:D15]", hojaGeneral), conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.ValorAsegurado = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));


                    if (isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$F16:F16]", hojaGeneral), conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$F15:F15]", hojaGeneral), conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.ValorRetenido = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));

                    // D26 (D25 when shifted) is read last, into ValorAsegurable.
                    if (isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D26:D26]", hojaGeneral), conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand(string.Format("SELECT * FROM [{0}$D25:D25]", hojaGeneral), conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.ValorAsegurable = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));

                    // The workbook's creation time becomes FechaFinalizacion, overwriting any date
                    // that a ValidaArchivos* call set for the same run.
                    FechaFinalizacion = File.GetCreationTime(PathResultados);
                }
            }
        }

        /// <summary>
        /// Uses the same cell map as ReadExcelResultados but with the Spanish sheet names written
        /// in, so it reads only workbooks whose sheets carry those names. Every call in this class
        /// passes just two arguments, so isRegulatorio stays INACTIVO and the unshifted cells (C37,
        /// D17:D18 and the rest) are the ones read.
        /// </summary>
        private void ReadExcelResultadosPR(CommonCalculo.ResultadoEvaluacion resultado, string PathResultados, bool cumulo = false, Common.ESTATUS isRegulatorio = Common.ESTATUS.INACTIVO)
        {
            {
                //LECTURA DE DATOS DE CONEXION A EXCEL*********************************************************
                string connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + PathResultados + ";Extended Properties='Excel 12.0 Xml;HDR=NO'";
                //**********************************************************************************************
                using (OleDbConnection conn = new OleDbConnection(connectionString))
                {
                    DataTable table = new DataTable();
                    // Only D6 of the requested D6:G6 range is used, because HDR=NO makes it
                    // Rows[0][0].
                    OleDbCommand cmd = new OleDbCommand("SELECT * FROM [Resultados Generales Completo$D6:G6]", conn);
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.FechaCorte = table.Rows[0][0].ToString();

                    // Get the data in sheet2.
                    cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D5:D5]", conn);
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.FechaEvaluacion = table.Rows[0][0].ToString();

                    // The INACTIVO branches are the ones taken by the calls in this class. The
                    // else branches mirror the one-row upward shift of ReadExcelResultados.
                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$C37:C37]", conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$C36:C36]", conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.Version = table.Rows[0][0].ToString();

                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D17:D18]", conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D16:D17]", conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    // Rows[0] and Rows[1] follow the two cells of the range, top to bottom. A
                    // range with fewer than two filled rows makes Rows[1] throw.
                    resultado.Prima_Total = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));
                    resultado.PML_Total = Convert.ToDouble(QuitaMoneda(table.Rows[1][0].ToString()));

                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$F17:F18]", conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$F16:F17]", conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.Prima_Retenida = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));
                    resultado.PML_Retenido = Convert.ToDouble(QuitaMoneda(table.Rows[1][0].ToString()));

                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D16:D16]", conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D15:D15]", conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.ValorAsegurado = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));

                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$F16:F16]", conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$F15:F15]", conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.ValorRetenido = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));

                    if(isRegulatorio == Common.ESTATUS.INACTIVO)
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D26:D26]", conn);
                    }
                    else
                    {
                        cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D25:D25]", conn);
                    }
                    table = new DataTable();
                    using (OleDbDataAdapter da = new OleDbDataAdapter())
                    {
                        da.SelectCommand = cmd;
                        da.Fill(table);
                    }
                    resultado.ValorAsegurable = Convert.ToDouble(QuitaMoneda(table.Rows[0][0].ToString()));
                    //Se recupera la fecha de corte con la que se realizo la carga del archivo
                    FechaFinalizacion = File.GetCreationTime(PathResultados);
                }
            }
        }

        /// <summary>
        /// Probes the outputs of a scenario run. ResultadosEscenario is set only if
        /// EvaluacionEscenarioXML.xml exists. ResultadosPerdidasUbicacion uses its absence to
        /// decide whether to total the per-location rows itself.
        /// </summary>
        public override CommonCalculo.ArchivosResultados ValidaArchivosResultadosEscenario(Common.RAMO ramo)
        {
            CommonCalculo.ArchivosResultados archivos = new CommonCalculo.ArchivosResultados();

            if (File.Exists(Path.Combine(DirResultados, "EvaluacionEscenarioXML.xml")))
            {
                archivos.ResultadosEscenario = Path.Combine(DirResultados, "EvaluacionEscenarioXML.xml");
            }

            //Revisa existencia de archivos de notificaciones y errores
            if (File.Exists(Path.Combine(DirResultados, "NotificacionesXML.xml")))
            {
                archivos.Notificaciones = Path.Combine(DirResultados, "NotificacionesXML.xml");
            }
            if (File.Exists(Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml")))
            {
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml");
            }

            //Revisa la existencia de archivos de datos tecnicas
            if (ramo == Common.RAMO.SISMO)
            {
                // Only SISMO and HIDRO are handled, so with RAMO.AMBOS neither block runs and
                // Agrupacion and Ubicacion stay null. Within SISMO each later hit overwrites
                // Agrupacion, so the Guatemala EARTHQUAKE file wins over the Mexico files when
                // several exist.
                if (File.Exists(Path.Combine(DirResultados, "AG_EvalEsc_SISMO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "AG_EvalEsc_SISMO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Guatemala.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_SISMO_Guatemala.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Guatemala.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Guatemala.shp");
                }
                // For Ubicacion, ProcAut_SISMO.shp is checked last. It therefore wins over both
                // the per-location file and ProcAut_EARTHQUAKE.shp.
                if (File.Exists(Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_SISMO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_SISMO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_SISMO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_SISMO.shp");
                }
            }
            // For Agrupacion the HIDRO spelling is checked last and wins over HYDRO. For Ubicacion
            // the order is reversed and ProcAut_HYDRO.shp wins, because that is where each check
            // sits.
            if (ramo == Common.RAMO.HIDRO)
            {
                if (File.Exists(Path.Combine(DirResultados, "AG_EvalEsc_HIDRO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "AG_EvalEsc_HIDRO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_HIDRO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_HIDRO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HIDRO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_HIDRO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HYDRO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_HYDRO.shp");
                }
            }

            return archivos;
        }

        /// <summary>
        /// Appends one NOTIFICACION entry for each Mensaje element found at any depth, since the //
        /// path matches everywhere, and keeps the messages already in the list. InnerXml is copied,
        /// so any markup nested inside a Mensaje is kept as text in the message.
        /// </summary>
        public override void Notificaciones(CommonCalculo.ArchivosResultados archivos, ref CommonCalculo.Resultado resultado)
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            // The list is created only if it is missing. This lets Notificaciones and
            // Advertencias_Errores run in either order on the same Resultado, with both appending
            // to one shared list.
            if (resultado.Mensajes == null)
            {
                resultado.Mensajes = new List<CommonCalculo.MensajePATM>();
            }

            // File.Exists is false for a null path. When no notification file was found, nothing
            // is added and no exception is raised.
            if (File.Exists(archivos.Notificaciones))
            { 
                doc.Load(archivos.Notificaciones);

                System.Xml.XmlNodeList mensajes = doc.SelectNodes("//Mensaje");
                for (int i = 0; i < mensajes.Count; i++)
                {
                    resultado.Mensajes.Add(new CommonCalculo.MensajePATM() { Mensaje = mensajes.Item(i).InnerXml, Nivel = Common.TIPO_MENSAJE.NOTIFICACION });
                }
            }
        }

        /// <summary>
        /// Reads warnings and then errors from one file. Each kind is capped separately at ten
        /// entries plus one overflow notice, and all of them are appended to the shared Mensajes
        /// list.
        /// </summary>
        public override void Advertencias_Errores(CommonCalculo.ArchivosResultados archivos, ref CommonCalculo.Resultado resultado)
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            if (resultado.Mensajes == null)
            {
                resultado.Mensajes = new List<CommonCalculo.MensajePATM>();
            }

            if (File.Exists(archivos.AdvertenciasErrores))
            {
                doc.Load(archivos.AdvertenciasErrores);
                System.Xml.XmlNodeList advertencias = doc.SelectNodes("//Advertencia");
                for (int i = 0; i < advertencias.Count; i++)
                {
                    resultado.Mensajes.Add(new CommonCalculo.MensajePATM() { Mensaje = advertencias.Item(i).InnerXml, Nivel = Common.TIPO_MENSAJE.ADVERTENCIA });
                    // When the tenth item (index 9) has been added and more exist, a notice is
                    // appended and the loop stops. For 25 warnings this adds 10 warnings plus the
                    // notice, 11 entries in all. For exactly 10 warnings the condition never holds
                    // and no notice is added.
                    if (i == 9 && advertencias.Count > 10)
                    {
                        resultado.Mensajes.Add(new CommonCalculo.MensajePATM() { Mensaje = "El numero de advertencias supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de advertencias.", Nivel = Common.TIPO_MENSAJE.ADVERTENCIA });
                        break;
                    }
                }

                // Errors are counted separately from warnings. A file with 15 of each yields 22
                // entries: 10 warnings and a notice, followed by 10 errors and a notice.
                System.Xml.XmlNodeList errores = doc.SelectNodes("//Error");
                for (int i = 0; i < errores.Count; i++)
                {
                    resultado.Mensajes.Add(new CommonCalculo.MensajePATM() { Mensaje = errores.Item(i).InnerXml, Nivel = Common.TIPO_MENSAJE.ERROR });
                    if (i == 9 && errores.Count > 10)
                    {
                        resultado.Mensajes.Add(new CommonCalculo.MensajePATM() { Mensaje = "El numero de errores supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de errores.", Nivel = Common.TIPO_MENSAJE.ERROR });
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Builds per-zone summaries from the grouping shapefiles, one list per peril, and replaces
        /// the ZonaAgrupacion of the matching ResultadoEvaluacion. A peril is skipped when its path
        /// list is null or empty, or when resultado has no evaluation object for it.
        /// RecuperaResultados or RecuperaCumulos must therefore have created SISMO or HIDRO
        /// beforehand.
        /// </summary>
        public override void ResultadosZonasAgrupacion(CommonCalculo.ArchivosResultados archivos, ref CommonCalculo.Resultado resultado)
        {
            try
            {
                //Resultados por Zona de Agrupacion
                if (archivos.AgrupacionSismo != null && archivos.AgrupacionSismo.Count > 0 && resultado.SISMO != null)
                {
                    List<Common.Evaluacion.ZonaAgrupacion> AgrupacionesSismo = new List<Common.Evaluacion.ZonaAgrupacion>();
                    foreach (var archivo in archivos.AgrupacionSismo)
                    {
                        // FillAttributes loads the attribute table into DataTable before its rows
                        // are walked.
                        IFeatureSet feature = FeatureSet.OpenFile(archivo);
                        feature.FillAttributes();
                        DataTable dataTableFeatureSetReporte = feature.DataTable;
                        Common.Evaluacion.ZonaAgrupacion zona = null;
                        for (int i = 0; i < dataTableFeatureSetReporte.Rows.Count; i++)
                        {
                            // A row is kept if any of its five amounts is non-zero, and rows where
                            // all five are zero are dropped. The values are parsed from their text
                            // with the current culture, so an empty or non-numeric cell throws.
                            // The outer catch then logs it and ends the method before this peril's
                            // list is assigned.
                            if ((float.Parse(dataTableFeatureSetReporte.Rows[i]["ASEGURABLE"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["ASEGURADA"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["RETENIDA"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["PR_T"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["PR_R"].ToString()) != 0))
                            {
                                zona = new Common.Evaluacion.ZonaAgrupacion();
                                // Every field is stored as text, as the attribute table renders
                                // it. Of these, only NOM_ENT goes through Corrige_Estado first.
                                zona.CVE_ENT = dataTableFeatureSetReporte.Rows[i]["CVE_ENT"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["CVE_ENT"].ToString();
                                zona.NOM_ENT = dataTableFeatureSetReporte.Rows[i]["NOM_ENT"] == null ? "" : Corrige_Estado(dataTableFeatureSetReporte.Rows[i]["NOM_ENT"].ToString());
                                zona.REGION = dataTableFeatureSetReporte.Rows[i]["REGION"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["REGION"].ToString();
                                zona.ZonasAfectacion = dataTableFeatureSetReporte.Rows[i]["AGRUPACION"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["AGRUPACION"].ToString();
                                zona.ASEGURABLE = dataTableFeatureSetReporte.Rows[i]["ASEGURABLE"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["ASEGURABLE"].ToString();
                                zona.ASEGURADA = dataTableFeatureSetReporte.Rows[i]["ASEGURADA"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["ASEGURADA"].ToString();
                                zona.RETENIDA = dataTableFeatureSetReporte.Rows[i]["RETENIDA"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["RETENIDA"].ToString();
                                zona.PR_T = dataTableFeatureSetReporte.Rows[i]["PR_T"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["PR_T"].ToString();
                                zona.PR_R = dataTableFeatureSetReporte.Rows[i]["PR_R"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["PR_R"].ToString();
                                zona.GroundUp = dataTableFeatureSetReporte.Rows[i]["GroundUp"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["GroundUp"].ToString();
                                // Zones from several files go into one list in file order, then
                                // row order. Rows repeated across files are not merged.
                                AgrupacionesSismo.Add(zona);
                            }
                        }
                    }
                    resultado.SISMO.ZonaAgrupacion = AgrupacionesSismo;
                }
                if (archivos.AgrupacionHidro != null && archivos.AgrupacionHidro.Count > 0 && resultado.HIDRO != null)
                {
                    List<Common.Evaluacion.ZonaAgrupacion> AgrupacionesHidro = new List<Common.Evaluacion.ZonaAgrupacion>();
                    foreach (var archivo in archivos.AgrupacionHidro)
                    {
                        IFeatureSet feature = FeatureSet.OpenFile(archivo);
                        feature.FillAttributes();
                        DataTable dataTableFeatureSetReporte = feature.DataTable;
                        Common.Evaluacion.ZonaAgrupacion zona = null;
                        for (int i = 0; i < dataTableFeatureSetReporte.Rows.Count; i++)
                        {
                            if ((float.Parse(dataTableFeatureSetReporte.Rows[i]["ASEGURABLE"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["ASEGURADA"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["RETENIDA"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["PR_T"].ToString()) != 0) ||
                                (double.Parse(dataTableFeatureSetReporte.Rows[i]["PR_R"].ToString()) != 0))
                            {
                                zona = new Common.Evaluacion.ZonaAgrupacion();
                                zona.CVE_ENT = dataTableFeatureSetReporte.Rows[i]["CVE_ENT"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["CVE_ENT"].ToString();
                                // HIDRO rows carry ZonaHidro instead of REGION and AGRUPACION, and
                                // their NOM_ENT is stored without passing through Corrige_Estado.
                                zona.NOM_ENT = dataTableFeatureSetReporte.Rows[i]["NOM_ENT"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["NOM_ENT"].ToString();
                                zona.ZonaHidro = dataTableFeatureSetReporte.Rows[i]["ZonaHidro"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["ZonaHidro"].ToString();
                                zona.ASEGURABLE = dataTableFeatureSetReporte.Rows[i]["ASEGURABLE"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["ASEGURABLE"].ToString();
                                zona.ASEGURADA = dataTableFeatureSetReporte.Rows[i]["ASEGURADA"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["ASEGURADA"].ToString();
                                zona.RETENIDA = dataTableFeatureSetReporte.Rows[i]["RETENIDA"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["RETENIDA"].ToString();
                                zona.PR_T = dataTableFeatureSetReporte.Rows[i]["PR_T"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["PR_T"].ToString();
                                zona.PR_R = dataTableFeatureSetReporte.Rows[i]["PR_R"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["PR_R"].ToString();
                                zona.GroundUp = dataTableFeatureSetReporte.Rows[i]["GroundUp"] == null ? "" : dataTableFeatureSetReporte.Rows[i]["GroundUp"].ToString();
                                AgrupacionesHidro.Add(zona);
                            }
                        }
                    }
                    resultado.HIDRO.ZonaAgrupacion = AgrupacionesHidro;
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged and swallowed. A SISMO list already assigned stays in
                // place, while the peril that failed keeps its earlier ZonaAgrupacion.
                logger.LogError(ex, "ResultadosZonasAgrupacion");
            }
        }

        /// <summary>
        /// Streams one TarifaTecnica per feature of each technical shapefile into the IResultados
        /// sink, SISMO first and then HIDRO. TotalIncisos is called with a file's row count before
        /// that file's rows are inserted, once for each file present.
        /// </summary>
        public override void ResultadosTarifasTecnicas(CommonCalculo.ArchivosResultados archivos, CommonCalculo.IResultados resultados)
        {
            try
            {
                // The flag passed to InsertaResultado is true when the server type is neither
                // ORACLE nor HANA, or whenever USE_GENERIC_INSERT is on. For example, ORACLE with
                // the setting off gives false, ORACLE with it on gives true, and any other server
                // type gives true either way.
                bool inserta_bd_SSQL = ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.ORACLE && ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.HANA;
                if (ConfigManager.GetConfig().USE_GENERIC_INSERT)
                {
                    inserta_bd_SSQL = ConfigManager.GetConfig().USE_GENERIC_INSERT;
                }
                if (!string.IsNullOrEmpty(archivos.TecnicasSismo))
                {
                    IFeatureSet feature = null;
                    feature = FeatureSet.OpenFile(archivos.TecnicasSismo);
                    
                    feature.FillAttributes();

                    resultados.TotalIncisos(feature.DataTable.Rows.Count);

                    // The policy column is detected per file. POLICY_NUM is checked second and
                    // wins when both columns exist. With neither column, NUMPOLIZA is stored as an
                    // empty string.
                    string numpoliza = "";
                    if (feature.DataTable.Columns.Contains("NUM_POLIZA"))
                    {
                        numpoliza = "NUM_POLIZA";
                    }
                    if (feature.DataTable.Columns.Contains("POLICY_NUM"))
                    {
                        numpoliza = "POLICY_NUM";
                    }
                    foreach (var item in feature.Features)
                    {
                        // Some values are read by column name and others by position: TIPO is the
                        // first attribute and GroundUp the last. The shapefile's column order must
                        // therefore keep those two at the ends.
                        var row = item.DataRow;

                        resultados.InsertaResultado(new CommonCalculo.TarifaTecnica
                        {
                            RAMO = Common.RAMO.SISMO,
                            TIPO = Convert.ToInt32(row.ItemArray[0]),
                            NUMREG = Convert.ToInt32(row["IDENTIFICA"]),
                            ZAGR = row["ZAGR"].ToString(),
                            ASEGURABLE = double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]),
                            ASEGURADA = double.IsNaN(Convert.ToDouble(row["ASEGURADA"])) ? 0 : Convert.ToDouble(row["ASEGURADA"]),
                            RETENIDA = double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row.ItemArray[5]),
                            PR_T = double.IsNaN(Convert.ToDouble(row["PR_T"])) ? 0 : Convert.ToDouble(row["PR_T"]),
                            PR_R = double.IsNaN(Convert.ToDouble(row["PR_R"])) ? 0 : Convert.ToDouble(row["PR_R"]),
                            PR_T_AM = double.IsNaN(Convert.ToDouble(row["PR_T_AM"])) ? 0 : Convert.ToDouble(row["PR_T_AM"]),
                            PR_R_AM = double.IsNaN(Convert.ToDouble(row["PR_R_AM"])) ? 0 : Convert.ToDouble(row["PR_R_AM"]),
                            PR_T_DEV = double.IsNaN(Convert.ToDouble(row["PR_T_DEV"])) ? 0 : Convert.ToDouble(row["PR_T_DEV"]),
                            PR_T_NODEV = double.IsNaN(Convert.ToDouble(row["PR_T_NODEV"])) ? 0 : Convert.ToDouble(row["PR_T_NODEV"]),
                            PR_R_DEV = double.IsNaN(Convert.ToDouble(row["PR_R_DEV"])) ? 0 : Convert.ToDouble(row["PR_R_DEV"]),
                            PR_R_NODEV = double.IsNaN(Convert.ToDouble(row["PR_R_NODEV"])) ? 0 : Convert.ToDouble(row["PR_R_NODEV"]),
                            PMAX_T = double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]),
                            PMAX_R = double.IsNaN(Convert.ToDouble(row["PMAX_R"])) ? 0 : Convert.ToDouble(row["PMAX_R"]),
                            GroundUp = double.IsNaN(Convert.ToDouble(row.ItemArray[row.ItemArray.Length - 1])) ? 0 : Convert.ToDouble(row.ItemArray[row.ItemArray.Length - 1]),
                            NUMPOLIZA = string.IsNullOrEmpty(numpoliza) ? "" : row[numpoliza].ToString(),
                            LATITUD = item.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = item.Geometry.Centroid.Coordinate.X
                        }, inserta_bd_SSQL);
                    }
                }
                if (!string.IsNullOrEmpty(archivos.TecnicasHidro))
                {
                    // The HIDRO file goes through the same mapping. Both blocks share one try, so
                    // a failure in the SISMO block means this block never runs.
                    IFeatureSet feature = FeatureSet.OpenFile(archivos.TecnicasHidro);
                    feature.FillAttributes();
                    DataTable dt1 = feature.DataTable;

                    resultados.TotalIncisos(dt1.Rows.Count);

                    string numpoliza = "";
                    if (feature.DataTable.Columns.Contains("NUM_POLIZA"))
                    {
                        numpoliza = "NUM_POLIZA";
                    }
                    if (feature.DataTable.Columns.Contains("POLICY_NUM"))
                    {
                        numpoliza = "POLICY_NUM";
                    }
                    foreach (var item in feature.Features)
                    {
                        var row = item.DataRow;
                        resultados.InsertaResultado(new CommonCalculo.TarifaTecnica
                        {
                            RAMO = Common.RAMO.HIDRO,
                            TIPO = Convert.ToInt32(row.ItemArray[0]),
                            NUMREG = Convert.ToInt32(row["IDENTIFICA"]),
                            ZAGR = row["ZAGR"].ToString(),
                            ASEGURABLE = double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]),
                            ASEGURADA = double.IsNaN(Convert.ToDouble(row["ASEGURADA"])) ? 0 : Convert.ToDouble(row["ASEGURADA"]),
                            RETENIDA = double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row.ItemArray[5]),
                            PR_T = double.IsNaN(Convert.ToDouble(row["PR_T"])) ? 0 : Convert.ToDouble(row["PR_T"]),
                            PR_R = double.IsNaN(Convert.ToDouble(row["PR_R"])) ? 0 : Convert.ToDouble(row["PR_R"]),
                            PR_T_AM = double.IsNaN(Convert.ToDouble(row["PR_T_AM"])) ? 0 : Convert.ToDouble(row["PR_T_AM"]),
                            PR_R_AM = double.IsNaN(Convert.ToDouble(row["PR_R_AM"])) ? 0 : Convert.ToDouble(row["PR_R_AM"]),
                            PR_T_DEV = double.IsNaN(Convert.ToDouble(row["PR_T_DEV"])) ? 0 : Convert.ToDouble(row["PR_T_DEV"]),
                            PR_T_NODEV = double.IsNaN(Convert.ToDouble(row["PR_T_NODEV"])) ? 0 : Convert.ToDouble(row["PR_T_NODEV"]),
                            PR_R_DEV = double.IsNaN(Convert.ToDouble(row["PR_R_DEV"])) ? 0 : Convert.ToDouble(row["PR_R_DEV"]),
                            PR_R_NODEV = double.IsNaN(Convert.ToDouble(row["PR_R_NODEV"])) ? 0 : Convert.ToDouble(row["PR_R_NODEV"]),
                            PMAX_T = double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]),
                            PMAX_R = double.IsNaN(Convert.ToDouble(row["PMAX_R"])) ? 0 : Convert.ToDouble(row["PMAX_R"]),
                            GroundUp = double.IsNaN(Convert.ToDouble(row.ItemArray[row.ItemArray.Length - 1])) ? 0 : Convert.ToDouble(row.ItemArray[row.ItemArray.Length - 1]),
                            NUMPOLIZA = string.IsNullOrEmpty(numpoliza) ? "" : row[numpoliza].ToString(),
                            LATITUD = item.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = item.Geometry.Centroid.Coordinate.X
                    }, inserta_bd_SSQL);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors from either file are logged under this single label and are not rethrown.
                logger.LogError(ex, "RecuperaResultadosEvaluacionEscenario");
            }
        }

        /// <summary>
        /// Inserts per-location loss rows from the Ubicacion shapefile, tagged with the given ramo.
        /// When no scenario XML was found, it also sums them into resultado.ESCENARIO. No premium
        /// fields are set here, and ZAGR and NUMPOLIZA are taken by position (attributes 2 and 17),
        /// so the file layout must keep them there.
        /// </summary>
        public override void ResultadosPerdidasUbicacion(CommonCalculo.ArchivosResultados archivos, CommonCalculo.IResultados resultados, Common.RAMO ramo, ref CommonCalculo.Resultado resultado)
        {
            try
            {
                // The flag follows the same server-type and USE_GENERIC_INSERT rule as in
                // ResultadosTarifasTecnicas.
                bool inserta_bd_SSQL = ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.ORACLE && ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.HANA;
                if (ConfigManager.GetConfig().USE_GENERIC_INSERT)
                {
                    inserta_bd_SSQL = ConfigManager.GetConfig().USE_GENERIC_INSERT;
                }
                if (!string.IsNullOrEmpty(archivos.Ubicacion))
                {
                    // Running totals for the fallback summary. They stay 0 when the file has no
                    // features.
                    double ASEGURABLE = 0;
                    double RETENIDA = 0;
                    double PMAX_T = 0;
                    double PMAX_R = 0;

                    IFeatureSet feature = null;
                    feature = FeatureSet.OpenFile(archivos.Ubicacion);
                    feature.FillAttributes();

                    resultados.TotalIncisos(feature.DataTable.Rows.Count);

                    foreach (var item in feature.Features)
                    {
                        var row = item.DataRow;

                        // NUMREG is 0 for rows whose ASEGURABLE is NaN, and otherwise the
                        // IDENTIFICA value. The other numbers map NaN to 0 the same way as in
                        // ResultadosTarifasTecnicas.
                        resultados.InsertaResultado(new CommonCalculo.TarifaTecnica
                        {
                            RAMO = ramo,
                            TIPO = Convert.ToInt32(row.ItemArray[0]),
                            NUMREG = double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToInt32(row["IDENTIFICA"]),
                            ZAGR = row.ItemArray[2].ToString(),
                            ASEGURABLE = double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]),
                            ASEGURADA = double.IsNaN(Convert.ToDouble(row["ASEGURADA"])) ? 0 : Convert.ToDouble(row["ASEGURADA"]),
                            RETENIDA = double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row["RETENIDA"]),
                            PMAX_T = double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]),
                            PMAX_R = double.IsNaN(Convert.ToDouble(row["PMAX_R"])) ? 0 : Convert.ToDouble(row["PMAX_R"]),
                            GroundUp = double.IsNaN(Convert.ToDouble(row["GroundUp"])) ? 0 : Convert.ToDouble(row["GroundUp"]),
                            NUMPOLIZA = row.ItemArray[17].ToString(),
                            LATITUD = item.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = item.Geometry.Centroid.Coordinate.X
                        }, inserta_bd_SSQL);

                        // Totals are accumulated only while archivos.ResultadosEscenario does not
                        // exist, and File.Exists is false for a null path. NaN counts as 0, so two
                        // rows with ASEGURABLE 100 and NaN add up to 100.
                        if (!File.Exists(archivos.ResultadosEscenario))
                        {
                            ASEGURABLE += double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]);
                            RETENIDA += double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row["RETENIDA"]);
                            PMAX_T += double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]);
                            PMAX_R += double.IsNaN(Convert.ToDouble(row["PMAX_R"])) ? 0 : Convert.ToDouble(row["PMAX_R"]);
                        }
                    }


                    if (!File.Exists(archivos.ResultadosEscenario))
                    {
                        // The totals are stored as text through ToString in the current culture.
                        // PerdidaTotal and PerdidaRetenida come from PMAX_T and PMAX_R, and
                        // Peligro and Escenario are left unset in this fallback.
                        resultado.ESCENARIO = new CommonCalculo.ResultadoEscenario
                        {
                            ValorAsegurable = ASEGURABLE.ToString(),
                            PerdidaRetenida = PMAX_R.ToString(),
                            PerdidaTotal = PMAX_T.ToString(),
                            ValorRetenido = RETENIDA.ToString()
                        };
                        // Only the fallback path sets the date, taking it from the shapefile's
                        // creation time.
                        FechaFinalizacion = File.GetCreationTime(archivos.Ubicacion);
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure partway through leaves the earlier rows inserted and
                // resultado.ESCENARIO unchanged, because ESCENARIO is assigned only after the
                // loop.
                logger.LogError(ex, "ResultadosPerdidasUbicacion");
            }
        }

        /// <summary>
        /// Reads the scenario XML straight from DirResultados rather than from an
        /// ArchivosResultados, and hands one ResultadoEscenario to the sink. All six nodes are
        /// required: a missing one makes SelectSingleNode return null and InnerXml throw, the error
        /// is logged and nothing is inserted. Double quotes are stripped from ESCENARIO here, but
        /// not in RecuperaResultadosEscenario.
        /// </summary>
        public override void RecuperaResultadosEvaluacionEscenario(CommonCalculo.IResultados resultados)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                if (File.Exists(Path.Combine(DirResultados, "EvaluacionEscenarioXML.xml")))
                {
                    doc.Load(Path.Combine(DirResultados, "EvaluacionEscenarioXML.xml"));
                    resultados.InsertaResultadoEscenario(new CommonCalculo.ResultadoEscenario
                    {
                        Peligro = doc.SelectSingleNode("//PERDIDAS/PELIGRO").InnerXml,
                        Escenario = doc.SelectSingleNode("//PERDIDAS/ESCENARIO").InnerXml.Replace("\"", ""),
                        ValorAsegurable = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/VALOR_ASEGURABLE_TOTAL").InnerXml),
                        ValorRetenido = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/VALOR_ASEGURABLE_RETENIDO").InnerXml),
                        PerdidaTotal = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/PERDIDA_ESPERADA_TOTAL").InnerXml),
                        PerdidaRetenida = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/PERDIDA_ESPERADA_RETENIDA").InnerXml)
                    });
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "RecuperaResultadosEvaluacionEscenario");
            }
        }

        /// <summary>
        /// Loads the full evaluation for each peril whose results path was found. The steps run in
        /// this order: the summary from the workbook or XML, then the PMLs, the technical data and
        /// the reserve. The results go into a new ResultadoEvaluacion that replaces any earlier
        /// one.
        /// </summary>
        public override void RecuperaResultados(CommonCalculo.ArchivosResultados archivos, ref CommonCalculo.Resultado resultado, Common.RAMO ramo)
        {
            // RecuperaPML loads archivos.PMLSismo without an existence check. A results file found
            // without its DatosEvaluacion file makes Load throw here, and this method does not
            // catch it.
            if (!string.IsNullOrEmpty(archivos.ResultadosSismo))
            {
                resultado.SISMO = new CommonCalculo.ResultadoEvaluacion();
                // ".xls" also matches ".xlsx", so both workbook formats go to the Excel reader
                // with default arguments, which select the INACTIVO cell map. Any other file is
                // read as XML.
                if (archivos.ResultadosSismo.Contains(".xls"))
                {
                    ReadExcelResultados(resultado.SISMO, archivos.ResultadosSismo);
                }
                else
                {
                    ReadXMLResultados(resultado.SISMO, archivos.ResultadosSismo);
                }


                // Recupera PMLS
                RecuperaPML(resultado.SISMO, archivos.PMLSismo);

                // Recupera Informacion Tecnica
                ResultadosTecnicos(archivos, resultado.SISMO, Common.RAMO.SISMO);

                // Recupera Informacion de la reserva
                RecuperaReserva(resultado.SISMO, archivos.ReservaSismo);
            }
            // HIDRO goes through the same steps with its own paths. It runs after SISMO, so an
            // exception in the SISMO steps leaves HIDRO unread.
            if (!string.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                resultado.HIDRO = new CommonCalculo.ResultadoEvaluacion();
                if (archivos.ResultadosHidro.Contains(".xls"))
                {
                    ReadExcelResultados(resultado.HIDRO, archivos.ResultadosHidro);
                }
                else
                {
                    ReadXMLResultados(resultado.HIDRO, archivos.ResultadosHidro);
                }

                // Recupera PMLS
                RecuperaPML(resultado.HIDRO, archivos.PMLHidro);

                // Recupera Informacion Tecnica
                ResultadosTecnicos(archivos, resultado.HIDRO, Common.RAMO.HIDRO);

                // Recupera Informacion de la reserva
                RecuperaReserva(resultado.HIDRO, archivos.ReservaHidro);
            }
        }

        /// <summary>
        /// First records any RNV CSV in archivos.ResultadosRNV, which changes the caller's object.
        /// It then reads the summaries with ReadExcelResultadosPR, plus the PMLs and the reserve.
        /// Technical data is not read on this path, and the ramo argument does not affect which
        /// blocks run.
        /// </summary>
        public override void RecuperaResultados(CommonCalculo.ArchivosResultados archivos, ref CommonCalculo.Resultado resultado, Common.RAMO ramo, string suffix = "")
        {
            
            // Five candidate names are tried and the last existing one wins, so "Resultados
            // Generales_NRV.csv" has the highest precedence. With none found, ResultadosRNV keeps
            // whatever value it already had.
            if (File.Exists(Path.Combine(DirResultados, "GeneralResults_NRV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "GeneralResults_NRV.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "GeneralResults_NVR.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "GeneralResults_NVR.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_RNV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_RNV.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_NVR.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_NVR.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_NRV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_NRV.csv");
            }

            // An empty or null suffix fills the plain SISMO and HIDRO slots. Any other suffix
            // routes each result into the X1, X2, CP or FAC slots below.
            if (string.IsNullOrEmpty(suffix))
            {
                if (!string.IsNullOrEmpty(archivos.ResultadosSismo))
                {
                    resultado.SISMO = new CommonCalculo.ResultadoEvaluacion();
                    if (archivos.ResultadosSismo.Contains(".xls"))
                    {
                        ReadExcelResultadosPR(resultado.SISMO, archivos.ResultadosSismo);
                    }
                    else
                    {
                        ReadXMLResultados(resultado.SISMO, archivos.ResultadosSismo);
                    }

                    // Recupera PMLS
                    RecuperaPML(resultado.SISMO, archivos.PMLSismo);

                    // Recupera Informacion de la reserva
                    RecuperaReserva(resultado.SISMO, archivos.ReservaSismo);
                }
                if (!string.IsNullOrEmpty(archivos.ResultadosHidro))
                {
                    resultado.HIDRO = new CommonCalculo.ResultadoEvaluacion();
                    if (archivos.ResultadosHidro.Contains(".xls"))
                    {
                        ReadExcelResultadosPR(resultado.HIDRO, archivos.ResultadosHidro);
                    }
                    else
                    {
                        ReadXMLResultados(resultado.HIDRO, archivos.ResultadosHidro);
                    }

                    // Recupera PMLS
                    RecuperaPML(resultado.HIDRO, archivos.PMLHidro);

                    // Recupera Informacion de la reserva
                    RecuperaReserva(resultado.HIDRO, archivos.ReservaHidro);
                }
            }
            else
            {
                if (!string.IsNullOrEmpty(archivos.ResultadosSismo))
                {
                    // A new object is built for each peril and attached only at the end. A suffix
                    // that contains none of X1, X2, CP or FAC therefore reads the files and then
                    // drops the result.
                    CommonCalculo.ResultadoEvaluacion res = new CommonCalculo.ResultadoEvaluacion();
                    if (archivos.ResultadosSismo.Contains(".xls"))
                    {
                        ReadExcelResultadosPR(res, archivos.ResultadosSismo);
                    }
                    else
                    {
                        ReadXMLResultados(res, archivos.ResultadosSismo);
                    }

                    // Recupera PMLS
                    RecuperaPML(res, archivos.PMLSismo);

                    // Recupera Informacion de la reserva
                    RecuperaReserva(res, archivos.ReservaSismo);

                    // The checks are independent substring tests. A suffix of "X1_CP" assigns the
                    // same instance to both X1_SISMO and CP_SISMO, so a change made through one
                    // slot shows in the other.
                    if (suffix.Contains("X1"))
                    {
                        resultado.X1_SISMO = res;
                    }
                    if (suffix.Contains("X2"))
                    {
                        resultado.X2_SISMO = res;
                    }
                    if (suffix.Contains("CP"))
                    {
                        resultado.CP_SISMO = res;
                    }
                    if (suffix.Contains("FAC"))
                    {
                        resultado.FAC_SISMO = res;
                    }
                }
                // HIDRO follows the same routing, using the _HIDRO slots.
                if (!string.IsNullOrEmpty(archivos.ResultadosHidro))
                {
                    CommonCalculo.ResultadoEvaluacion res = new CommonCalculo.ResultadoEvaluacion();
                    if (archivos.ResultadosHidro.Contains(".xls"))
                    {
                        ReadExcelResultadosPR(res, archivos.ResultadosHidro);
                    }
                    else
                    {
                        ReadXMLResultados(res, archivos.ResultadosHidro);
                    }

                    // Recupera PMLS
                    RecuperaPML(res, archivos.PMLHidro);

                    // Recupera Informacion de la reserva
                    RecuperaReserva(res, archivos.ReservaHidro);

                    if (suffix.Contains("X1"))
                    {
                        resultado.X1_HIDRO = res;
                    }
                    if (suffix.Contains("X2"))
                    {
                        resultado.X2_HIDRO = res;
                    }
                    if (suffix.Contains("CP"))
                    {
                        resultado.CP_HIDRO = res;
                    }
                    if (suffix.Contains("FAC"))
                    {
                        resultado.FAC_HIDRO = res;
                    }
                }
            }
        }
            
        

        /// <summary>
        /// Accumulations read the workbook with the regulatory status, so the row shift for
        /// non-INACTIVO applies. Technical and reserve data are not read here.
        /// </summary>
        public override void RecuperaCumulos(CommonCalculo.ArchivosResultados archivos, ref CommonCalculo.Resultado resultado, Common.RAMO ramo, Common.ESTATUS isRegulatorio, string suffix = "")
        {
            if (!string.IsNullOrEmpty(archivos.ResultadosSismo))
            {
                resultado.SISMO = new CommonCalculo.ResultadoEvaluacion();
                // The XML branch ignores isRegulatorio; only the Excel reader applies the status.
                if (archivos.ResultadosSismo.Contains(".xls"))
                {
                    ReadExcelResultados(resultado.SISMO, archivos.ResultadosSismo, true, isRegulatorio);
                }
                else
                {
                    ReadXMLResultados(resultado.SISMO, archivos.ResultadosSismo);
                }

                // Recupera PMLS
                RecuperaPML(resultado.SISMO, archivos.PMLSismo);
            }
            // The SISMO result is fully built before this check. When both paths are set, the
            // caller gets the exception with resultado.SISMO already filled in.
            if (!string.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                // With RAMO.AMBOS, ValidaArchivosResultadosCumulos can set a HIDRO workbook path,
                // and such a path set ends in this exception.
                throw new Exception("Los cumulos solo son soportados para SISMO");
            }
        }
        

        /// <summary>
        /// Replaces resultado.ESCENARIO with a new object on every call. With no scenario file the
        /// caller gets an empty ResultadoEscenario, not null and not the previous value. A missing
        /// node makes InnerXml throw, and this method does not catch it.
        /// </summary>
        public override void RecuperaResultadosEscenario(CommonCalculo.ArchivosResultados archivos, ref CommonCalculo.Resultado resultado)
        {
            resultado.ESCENARIO = new CommonCalculo.ResultadoEscenario();
            XmlDocument doc = new XmlDocument();
            if (File.Exists(archivos.ResultadosEscenario))
            {
                doc.Load(archivos.ResultadosEscenario);
                resultado.ESCENARIO.Escenario = doc.SelectSingleNode("//PERDIDAS/ESCENARIO").InnerXml;
                resultado.ESCENARIO.Peligro = doc.SelectSingleNode("//PERDIDAS/PELIGRO").InnerXml;
                resultado.ESCENARIO.ValorAsegurable = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/VALOR_ASEGURABLE_TOTAL").InnerXml);
                resultado.ESCENARIO.ValorRetenido = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/VALOR_ASEGURABLE_RETENIDO").InnerXml);
                resultado.ESCENARIO.PerdidaTotal = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/PERDIDA_ESPERADA_TOTAL").InnerXml);
                resultado.ESCENARIO.PerdidaRetenida = QuitaMoneda(doc.SelectSingleNode("//PERDIDAS/PERDIDA_ESPERADA_RETENIDA").InnerXml);

                if (File.Exists(archivos.ResultadosEscenario))
                {
                    //Se recupera la fecha de corte con la que se realizo la carga del archivo
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosEscenario);
                }
            }
        }

        /// <summary>
        /// Reads the summary from a results XML. Fecha_Corte, Fecha_Evaluacion, Version, PML_Total
        /// and PML_Retenido are required. The GroundUp values and the Primas and SP groups are
        /// optional, and their fields keep their defaults when absent.
        /// </summary>
        public override void ReadXMLResultados(CommonCalculo.ResultadoEvaluacion resultado, string PathResultados)
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            // With a missing file nothing is set and FechaFinalizacion is not updated.
            if (File.Exists(PathResultados))
            {
                doc.Load(PathResultados);
                resultado.FechaCorte = doc.SelectSingleNode("//Fecha_Corte").InnerXml;
                resultado.FechaEvaluacion = doc.SelectSingleNode("//Fecha_Evaluacion").InnerXml;
                resultado.Version = doc.SelectSingleNode("//Version").InnerXml;
                resultado.PML_Total = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//PML/PML_Total").InnerXml));
                resultado.PML_Retenido = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//PML/PML_Retenido").InnerXml));
                if (doc.SelectSingleNode("//PML/PML_GroundUp") != null)
                {
                    resultado.PML_GroundUp = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//PML/PML_GroundUp").InnerXml));
                }
                // Once a Primas element exists, Prima_Total and Prima_Retenida are both required
                // inside it; a Primas element without them throws.
                if (doc.SelectSingleNode("//Primas") != null)
                {
                    resultado.Prima_Total = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//Primas/Prima_Total").InnerXml));
                    resultado.Prima_Retenida = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//Primas/Prima_Retenida").InnerXml));
                    if (doc.SelectSingleNode("//Primas/Prima_GroundUp") != null)
                    {
                        resultado.Prima_GroundUp = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//Primas/Prima_GroundUp").InnerXml));
                    }
                }
                // The SP group follows the same rule. SP_Retenido is read from the SP_Ret element
                // and SP_GroundUp from SP_GUP.
                if (doc.SelectSingleNode("//SP") != null)
                {
                    resultado.SP_Total = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//SP/SP_Total").InnerXml));
                    resultado.SP_Retenido = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//SP/SP_Ret").InnerXml));
                    if (doc.SelectSingleNode("//SP/SP_GUP") != null)
                    {
                        resultado.SP_GroundUp = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//SP/SP_GUP").InnerXml));
                    }
                }
                //Se recupera la fecha de corte con la que se realizo la carga del archivo
                FechaFinalizacion = File.GetCreationTime(PathResultados);
            }
        }

        /// <summary>
        /// Produces nine periods, numbered 1 to 9, each built from whichever tagged nodes exist. A
        /// period with none of its nodes keeps default values but is still added. PathPML is loaded
        /// without an existence check, so callers must pass a file that was actually found.
        /// </summary>
        public override void RecuperaPML(CommonCalculo.ResultadoEvaluacion resultado, string PathPML)
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.Load(PathPML);
            // The list is replaced, not appended to, so calling this twice on one result leaves
            // only the second file's periods.
            resultado.Periodos = new List<Common.Evaluacion.Periodo>();
            for (int i = 1; i <= 9; i++)
            {
                Common.Evaluacion.Periodo periodo = new Common.Evaluacion.Periodo();
                periodo.Numero = i;

                // Anio, Total and Retenido each have two alternative tags, and the second one
                // tested wins when both exist. For example, with TR_T3 = 50 under PML_Total and
                // TR_T3 = 100 under PML_Gross, period 3 gets Anio 100.
                if (doc.SelectSingleNode($"//PML_Total/TR_T{i}") != null)
                {
                    periodo.Anio = Convert.ToInt32(doc.SelectSingleNode($"//PML_Total/TR_T{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//PML_Gross/TR_T{i}") != null)
                {
                    periodo.Anio = Convert.ToInt32(doc.SelectSingleNode($"//PML_Gross/TR_T{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//PML_Total/PML_T{i}") != null)
                {
                    periodo.Total = Convert.ToDouble(doc.SelectSingleNode($"//PML_Total/PML_T{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//PML_Gross/PML_Gross{i}") != null)
                {
                    periodo.Total = Convert.ToDouble(doc.SelectSingleNode($"//PML_Gross/PML_Gross{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//PML_Retenido/PML_R{i}") != null)
                {
                    periodo.Retenido = Convert.ToDouble(doc.SelectSingleNode($"//PML_Retenido/PML_R{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//PML_Retained/PML_Retained{i}") != null)
                {
                    periodo.Retenido = Convert.ToDouble(doc.SelectSingleNode($"//PML_Retained/PML_Retained{i}").InnerText);
                }

                // GroundUp and the three AEP values each have a single tag. The AEP values are
                // stored in the ALL_Total, ALL_Retenido and ALL_GroundUp fields.
                if (doc.SelectSingleNode($"//PML_GroundUp/PML_GUP{i}") != null)
                {
                    periodo.GroundUp = Convert.ToDouble(doc.SelectSingleNode($"//PML_GroundUp/PML_GUP{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//AEP_Total/AEP_T{i}") != null)
                {
                    periodo.ALL_Total = Convert.ToDouble(doc.SelectSingleNode($"//AEP_Total/AEP_T{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//AEP_Retenido/AEP_R{i}") != null)
                {
                    periodo.ALL_Retenido = Convert.ToDouble(doc.SelectSingleNode($"//AEP_Retenido/AEP_R{i}").InnerText);
                }

                if (doc.SelectSingleNode($"//AEP_GroundUp/AEP_GUP{i}") != null)
                {
                    periodo.ALL_GroundUp = Convert.ToDouble(doc.SelectSingleNode($"//AEP_GroundUp/AEP_GUP{i}").InnerText);
                }

                resultado.Periodos.Add(periodo);
            }
        }
    }
}
