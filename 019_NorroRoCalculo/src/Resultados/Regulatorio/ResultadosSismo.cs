/*
 * Reads the earthquake (SISMO) results that an evaluation leaves in DirResultados and loads them
 * into Resultado objects and an IResultados store. ValidaArchivosResultados finds which result,
 * PML, technical-rate, grouping and reserve files exist and records their paths in an
 * ArchivosResultados. RecuperaResultados, Notificaciones, Advertencias_Errores and
 * ResultadosTarifasTecnicas then read from those paths, so ValidaArchivosResultados has to run
 * first. Summary figures come from an Excel workbook read over OLE DB or from an XML file, PML
 * periods from XML, and per-item rates from shapefiles opened with DotSpatial. FixFiles deletes
 * generated files from the same directory, and several methods set the shared FechaFinalizacion.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;
using DotSpatial.Data;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Config;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Config.Configs;
using NorroRo.Config;

namespace NorroRo.Calculo.Resultados.Regulatorio
{
    /// <summary>
    /// The results directory (DirResultados), the logger, QuitaMoneda and FechaFinalizacion come
    /// from ResultadosBase. ValidaArchivosResultados, ReadExcelResultados and ReadXMLResultados all
    /// write FechaFinalizacion, so whichever of them runs last decides its value.
    /// </summary>
    public class ResultadosSismo : ResultadosBase
    {
        public ResultadosSismo(ILogger logger) : base(logger)
        {
        }

        /// <summary>
        /// Clears generated files from DirResultados by extension. The ramo and suffix arguments
        /// are not used, so every call removes the same set of files no matter which branch ran.
        /// </summary>
        public override ArchivosResultados FixFiles(RAMO ramo, String suffix = "")
        {
            foreach (var item in Directory.GetFiles(DirResultados, "*.xml"))
            {
                File.Delete(item);
            }

            foreach (var item in Directory.GetFiles(DirResultados, "*.txt"))
            {
                // The match is a substring test on the full path. Any .txt path that contains
                // either error-log name is kept, and every other .txt is deleted.
                if (!item.Contains("ErroresColectiva.txt") && !item.Contains("Errores.txt"))
                {
                    File.Delete(item);
                }
            }

            foreach (var item in Directory.GetFiles(DirResultados, "*.FUE"))
            {
                File.Delete(item);
            }

            foreach (var item in Directory.GetFiles(DirResultados, "*.shp"))
            {
                File.Delete(item);
            }
            
            foreach (var item in Directory.GetFiles(DirResultados, "*.shx"))
            {
                File.Delete(item);
            }
            
            foreach (var item in Directory.GetFiles(DirResultados, "*.dbf"))
            {
                // The same substring test keeps SISMO.dbf while every other .dbf in the directory
                // is deleted.
                if (!item.Contains("SISMO.dbf"))
                {
                    File.Delete(item);
                }
            }

            // No ArchivosResultados is built here. Callers get null and have to call
            // ValidaArchivosResultados to find the surviving files.
            return null;
        }

        /// <summary>
        /// Builds the list of result paths from whatever files exist in DirResultados. A field
        /// stays null when none of its candidate files is found, and later readers check for that
        /// null or for a missing file before they read.
        /// </summary>
        public override ArchivosResultados ValidaArchivosResultados(RAMO ramo)
        {
            ArchivosResultados archivos = new ArchivosResultados();

            // The notification and error/warning XML files are looked up for every ramo, before
            // the ramo check below.
            if (File.Exists(Path.Combine(DirResultados, "NotificacionesXML.xml")))
            {
                archivos.Notificaciones = Path.Combine(DirResultados, "NotificacionesXML.xml");
            }

            if (File.Exists(Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml")))
            {
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml");
            }

            // Earthquake files are only looked up for SISMO or AMBOS. For any other ramo, only
            // the message files are set.
            if (ramo == RAMO.SISMO || ramo == RAMO.AMBOS)
            {
                // For SISMO or AMBOS the grouping list is always created, even when it stays
                // empty, so readers of AgrupacionSismo get an empty list instead of null.
                archivos.AgrupacionSismo = new List<string>();
                // Each later match overwrites ResultadosSismo, so the last existing file wins. If
                // both "Resultados Generales.xls" and "ResultadosXML_EARTHQUAKE.xml" exist, the
                // XML path is kept and RecuperaResultados then takes the XML reader.
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales.xls")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales.xls");
                }

                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_SISMO.xls")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_SISMO.xls");
                }

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_SISMO.xml")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "ResultadosXML_SISMO.xml");
                }

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_EARTHQUAKE.xml")))
                {
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "ResultadosXML_EARTHQUAKE.xml");
                }


                // The same last-match rule applies here. When both shapefiles exist,
                // ProcAut_EARTHQUAKE.shp replaces ProcAut_SISMO.shp.
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_SISMO.shp")))
                {
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_SISMO.shp");
                }

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp")))
                {
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp");
                }

                // The checks run SISMO, then the bare "DatosEvaluacion_", then EARTHQUAKE. The
                // EARTHQUAKE file therefore takes priority, and the SISMO file is used only when
                // neither of the other two exists.
                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_SISMO.xml")))
                {
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_SISMO.xml");
                }

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_.xml")))
                {
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_.xml");
                }

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_EARTHQUAKE.xml")))
                {
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_EARTHQUAKE.xml");
                }

                //Mexico
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGSISMO_Mexico.shp")))
                {
                    // Unlike the single-path fields, every grouping shapefile that exists is
                    // appended. The list can hold up to four paths, in the order they are checked.
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AGSISMO_Mexico.shp"));
                }

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Mexico.shp")))
                {
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Mexico.shp"));
                }

                //Mexico
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp")))
                {
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp"));
                }

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp")))
                {
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp"));
                }

                if (File.Exists(Path.Combine(DirResultados, "Premiums_Reserve_S.xml")))
                {
                    archivos.ReservaSismo = Path.Combine(DirResultados, "Premiums_Reserve_S.xml");
                }

                // File.Exists returns false for a null path, so when no results file was found
                // this is skipped and FechaFinalizacion keeps its earlier value.
                if (File.Exists(archivos.ResultadosSismo))
                {
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosSismo);
                }
            }
            return archivos;
        }

        /// <summary>
        /// Fills resultado.SISMO only when a results path was found. The summary comes first, then
        /// PML periods, technical results and reserve, each read from its own path in archivos.
        /// </summary>
        public override void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado)
        {
            //Sismo
            if (!String.IsNullOrEmpty(archivos.ResultadosSismo))
            {
                resultado.SISMO = new ResultadoEvaluacion();
                // The reader is picked by whether the path text contains ".xls". Any other path,
                // such as ResultadosXML_SISMO.xml, goes to the XML reader.
                if (archivos.ResultadosSismo.Contains(".xls"))
                {
                    ReadExcelResultados(resultado.SISMO, archivos.ResultadosSismo);
                }
                else
                {
                    ReadXMLResultados(resultado.SISMO, archivos.ResultadosSismo);
                }

                // PMLSismo can be null here. RecuperaPML returns at once when its file does not
                // exist, which leaves Periodos untouched.
                RecuperaPML(resultado.SISMO, archivos.PMLSismo);
                // Earthquake technical rates are stored under RAMO.SISMO.
                ResultadosTecnicos(archivos, resultado.SISMO, RAMO.SISMO);
                RecuperaReserva(resultado.SISMO, archivos.ReservaSismo);
            }
        }

        /// <summary>
        /// Reads fixed cells of the "Resultados Generales" sheet, one range per query, into the
        /// summary fields. The cell addresses are the contract with the workbook layout, so moving
        /// a cell in the workbook requires the matching range to change.
        /// </summary>
        private void ReadExcelResultados(ResultadoEvaluacion resultado, string PathResultados)
        {
            // HDR=NO makes the provider treat the first cell of each range as data rather than as
            // a column header. A one-cell range such as D4:D4 therefore comes back as Rows[0][0].
            using (OleDbConnection connection = new OleDbConnection(
@"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + PathResultados + ";Extended Properties='Excel 12.0 Xml;HDR=NO'"))
            {
                DataTable dt = new DataTable();

                OleDbCommand cmd;
                //Recupera Fecha de Evaluacion
                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D4:D4]", connection);
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    // Fill opens the closed connection for the query and closes it again, so no
                    // explicit Open is needed for each of these queries.
                    adapter.Fill(dt);
                }
                resultado.FechaEvaluacion = dt.Rows[0][0].ToString();
                //Recupera Fecha de Corte
                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D5:D5]", connection);
                dt = new DataTable();
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    adapter.Fill(dt);
                }
                resultado.FechaCorte = dt.Rows[0][0].ToString();
                //Recupera Version
                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$C36:C36]", connection);
                dt = new DataTable();
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    adapter.Fill(dt);
                }
                resultado.Version = dt.Rows[0][0].ToString();
                //Recupera Primas
                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D16:D17]", connection);
                dt = new DataTable();
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    adapter.Fill(dt);
                }
                // D16:D17 returns two rows: row 0 is D16 (Prima_Total) and row 1 is D17
                // (PML_Total). TryParse leaves result at 0 when the text after QuitaMoneda does
                // not parse, so an unreadable cell becomes 0 instead of an exception.
                Double result = 0;
                Double.TryParse(QuitaMoneda(dt.Rows[0][0].ToString()), out result);
                resultado.Prima_Total = result;
                result = 0;
                Double.TryParse(QuitaMoneda(dt.Rows[1][0].ToString()), out result);
                resultado.PML_Total = result;

                // Column F holds the retained values for the same two rows: F16 gives
                // Prima_Retenida and F17 gives PML_Retenido.
                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$F16:F17]", connection);
                dt = new DataTable();
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    adapter.Fill(dt);
                }
                result = 0;
                Double.TryParse(QuitaMoneda(dt.Rows[0][0].ToString()), out result);
                resultado.Prima_Retenida = result;
                result = 0;
                Double.TryParse(QuitaMoneda(dt.Rows[1][0].ToString()), out result);
                resultado.PML_Retenido = result;
                //Recupera Valor asegurado
                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D15:D15]", connection);
                dt = new DataTable();
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    adapter.Fill(dt);
                }
                result = 0;
                Double.TryParse(QuitaMoneda(dt.Rows[0][0].ToString()), out result);
                resultado.ValorAsegurado = result;

                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$F15:F15]", connection);
                dt = new DataTable();
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    adapter.Fill(dt);
                }
                result = 0;
                Double.TryParse(QuitaMoneda(dt.Rows[0][0].ToString()), out result);
                resultado.ValorRetenido = result;
                //Recupera Valor asegurable
                cmd = new OleDbCommand("SELECT * FROM [Resultados Generales$D25:D25]", connection);
                dt = new DataTable();
                using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                {
                    adapter.SelectCommand = cmd;
                    adapter.Fill(dt);
                }
                result = 0;
                Double.TryParse(QuitaMoneda(dt.Rows[0][0].ToString()), out result);
                resultado.ValorAsegurable = result;

                // The test compares the runtime type name exactly with "Config_Regulatorio". The
                // earned and unearned premiums on the "Resultados Generales Completo" sheet are
                // read only under any other configuration type.
                if (nameof(Config_Regulatorio) != ConfigManager.GetConfig().GetType().Name)
                {
                    cmd = new OleDbCommand("SELECT * FROM [Resultados Generales Completo$E26:E27]", connection);
                    dt = new DataTable();
                    using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                    {
                        adapter.SelectCommand = cmd;
                        adapter.Fill(dt);
                    }
                    resultado.Devengado_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));
                    resultado.NoDevengado_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[1][0].ToString()));

                    cmd = new OleDbCommand("SELECT * FROM [Resultados Generales Completo$E30:E31]", connection);
                    dt = new DataTable();
                    using (OleDbDataAdapter adapter = new OleDbDataAdapter())
                    {
                        adapter.SelectCommand = cmd;
                        adapter.Fill(dt);
                    }
                    resultado.Devengado_Retenido = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));
                    resultado.NoDevengado_Retenido = Convert.ToDouble(QuitaMoneda(dt.Rows[1][0].ToString()));
                }
                // FechaFinalizacion is set to the workbook's creation time, replacing any value
                // set by ValidaArchivosResultados.
                FechaFinalizacion = File.GetCreationTime(PathResultados);
            }

        }

        /// <summary>
        /// Reads the summary from the XML results file with XPath queries that match at any depth.
        /// Fecha_Corte, Fecha_Evaluacion and Version have to exist, because SelectSingleNode
        /// returns null for a missing node and reading InnerXml from it throws.
        /// </summary>
        public override void ReadXMLResultados(ResultadoEvaluacion resultado, string PathResultados)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(PathResultados);
            //Se leen en caso de existir toso los resultados
            if (File.Exists(PathResultados))
            {
                // InnerXml is assigned as it stands, so the dates stay text exactly as written in
                // the file.
                resultado.FechaCorte = doc.SelectSingleNode("//Fecha_Corte").InnerXml;
                resultado.FechaEvaluacion = doc.SelectSingleNode("//Fecha_Evaluacion").InnerXml;
                resultado.Version = doc.SelectSingleNode("//Version").InnerXml;
                if (doc.SelectSingleNode("//PML/PML_GroundUp") != null)
                {
                    // This is gated on the same PML_GroundUp node that it reads.
                    resultado.PML_GroundUp = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//PML/PML_GroundUp").InnerXml));
                }
                // Only the parent SP node is tested. If SP exists but SP_Total, SP_Ret or SP_GUP
                // is missing, reading that child throws.
                if (doc.SelectSingleNode("//SP") != null)
                {
                    resultado.SP_Total = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//SP/SP_Total").InnerXml));
                    resultado.SP_Retenido = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//SP/SP_Ret").InnerXml));
                    resultado.SP_GroundUp = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//SP/SP_GUP").InnerXml));
                }

                if (doc.SelectSingleNode("//Primas") != null)
                {
                    resultado.Prima_Total = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//Primas/Prima_Total").InnerXml));
                    resultado.Prima_Retenida = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//Primas/Prima_Retenida").InnerXml));
                }

                // The presence of PML gates both reads, so PML_Total and PML_Retenido have to
                // exist whenever a PML node is present.
                if (doc.SelectSingleNode("//PML") != null)
                {
                    resultado.PML_Total = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//PML/PML_Total").InnerXml));
                    resultado.PML_Retenido = Convert.ToDouble(QuitaMoneda(doc.SelectSingleNode("//PML/PML_Retenido").InnerXml));
                }

                FechaFinalizacion = File.GetCreationTime(PathResultados);
            }
        }

        public override void RecuperaPML(ResultadoEvaluacion resultado, string PathPML)
        {
            if (!File.Exists(PathPML))
            {
                return;
            }

            XmlDocument doc = new XmlDocument();
            doc.Load(PathPML);
            // The list is replaced on each call, so calling it twice does not stack periods.
            resultado.Periodos = new List<Periodo>();
            for (int i = 1; i <= 9; i++)
            {
                // Under any configuration other than Config_Regulatorio, all nine periods are
                // added. Under Config_Regulatorio only a period whose TR_T value is 1500 is kept.
                // For example, if only TR_T3 holds 1500, Periodos ends up with one entry whose
                // Numero is 3.
                Periodo p = new Periodo();
                p.Numero = i;
                if (doc.SelectSingleNode(String.Format("//PML_Total/TR_T{0}", i)) != null)
                {
                    p.Anio = Convert.ToInt32(doc.SelectSingleNode(String.Format("//PML_Total/TR_T{0}", i)).InnerText);
                }
                // Solo toma el Sismo de 1500 que se le asigna anio = 1500 a manera de identificador en el reader
                if (nameof(Config_Regulatorio) != ConfigManager.GetConfig().GetType().Name || p.Anio == 1500)
                {
                    if (doc.SelectSingleNode(String.Format("//PML_Total/PML_T{0}", i)) != null)
                    {
                        p.Total = Convert.ToDouble(doc.SelectSingleNode(String.Format("//PML_Total/PML_T{0}", i)).InnerText);
                    }
                    if (doc.SelectSingleNode(String.Format("//PML_Retenido/PML_R{0}", i)) != null)
                    {
                        p.Retenido = Convert.ToDouble(doc.SelectSingleNode(String.Format("//PML_Retenido/PML_R{0}", i)).InnerText);
                    }
                    if (doc.SelectSingleNode(String.Format("//PML_GroundUp/PML_GUP{0}", i)) != null)
                    {
                        p.GroundUp = Convert.ToDouble(doc.SelectSingleNode(String.Format("//PML_GroundUp/PML_GUP{0}", i)).InnerText);
                    }


                    // The AEP values go into the ALL_* fields and use the same index i as the PML
                    // values of that period.
                    if (doc.SelectSingleNode(String.Format("//AEP_Total/AEP_T{0}", i)) != null)
                    {
                        p.ALL_Total = Convert.ToDouble(doc.SelectSingleNode(String.Format("//AEP_Total/AEP_T{0}", i)).InnerText);
                    }
                    if (doc.SelectSingleNode(String.Format("//AEP_Retenido/AEP_R{0}", i)) != null)
                    {
                        p.ALL_Retenido = Convert.ToDouble(doc.SelectSingleNode(String.Format("//AEP_Retenido/AEP_R{0}", i)).InnerText);
                    }
                    if (doc.SelectSingleNode(String.Format("//AEP_GroundUp/AEP_GUP{0}", i)) != null)
                    {
                        p.ALL_GroundUp = Convert.ToDouble(doc.SelectSingleNode(String.Format("//AEP_GroundUp/AEP_GUP{0}", i)).InnerText);
                    }
                    // The period is added only when it passed the configuration and year test
                    // above. Filtered periods are dropped and are not kept empty.
                    resultado.Periodos.Add(p);
                }
            }
        }



        /// <summary>
        /// Earlier SISMO and HIDRO messages are removed first, so repeated calls
        /// replace notifications instead of duplicating them. Messages of other ramos are kept.
        /// </summary>
        public override void Notificaciones(ArchivosResultados archivos, ref Resultado resultado)
        {
            XmlDocument doc = new XmlDocument();
            if (resultado.Mensajes == null)
            {
                resultado.Mensajes = new List<MensajePATM>();
            }
            resultado.Mensajes.RemoveAll(i => i.Ramo == RAMO.SISMO || i.Ramo == RAMO.HIDRO);
            // When the notifications file is missing, the list keeps only messages of other ramos,
            // because the SISMO and HIDRO entries were already removed above.
            if (File.Exists(archivos.Notificaciones))
            {
                doc.Load(archivos.Notificaciones);

                XmlNodeList nodeList;
                // Every Mensaje element at any depth becomes one notification, tagged as SISMO
                // whatever its position in the file.
                nodeList = doc.SelectNodes("//Mensaje");
                for (int i = 0; i < nodeList.Count; i++)
                {
                    resultado.Mensajes.Add(new MensajePATM()
                    {
						Mensaje = nodeList.Item(i).InnerXml,
                        Nivel = TIPO_MENSAJE.NOTIFICACION, 
                        Ramo = RAMO.SISMO
                    });
                }
            }
        }

        /// <summary>
        /// Adds warnings and then errors from the error/warning XML file to resultado.Mensajes,
        /// tagged as SISMO. Unlike Notificaciones, it does not remove earlier messages first, so
        /// each call appends to what is already in the list.
        /// </summary>
        public override void Advertencias_Errores(ArchivosResultados archivos, ref Resultado resultado)
        {
            XmlDocument doc = new XmlDocument();
            if (resultado.Mensajes == null)
            {
                resultado.Mensajes = new List<MensajePATM>();
            }
            if (File.Exists(archivos.AdvertenciasErrores))
            {
                doc.Load(archivos.AdvertenciasErrores);

                XmlNodeList nodeList;
                // Advertencia elements are matched at any depth, and their InnerXml, markup
                // included, becomes the message text.
                nodeList = doc.SelectNodes("//Advertencia");
                for (int i = 0; i < nodeList.Count; i++)
                {
                    resultado.Mensajes.Add(new MensajePATM()
                    {
                        Mensaje = nodeList.Item(i).InnerXml,
                        Nivel = TIPO_MENSAJE.ADVERTENCIA,
                        Ramo = RAMO.SISMO
                    });
                    if (nodeList.Count > 10)
                    {
                        resultado.Mensajes.Add(new MensajePATM()
                        {
                            Mensaje = "El numero de advertencias supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de advertencias.",
                            Nivel = TIPO_MENSAJE.ADVERTENCIA
                        });
                        break;
                    }
                }

                // Errors are handled after the warnings, so error messages always follow warning
                // messages in the list.
                nodeList = doc.SelectNodes("//Error");
                for (int i = 0; i < nodeList.Count; i++)
                {
                    resultado.Mensajes.Add(new MensajePATM()
                    {
                        Mensaje = nodeList.Item(i).InnerXml,
                        Nivel = TIPO_MENSAJE.ERROR,
                        Ramo = RAMO.SISMO
                    });
                    if (nodeList.Count > 10)
                    {
                        resultado.Mensajes.Add(new MensajePATM()
                        {
                            Mensaje = "El numero de errores supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de errores.",
                            Nivel = TIPO_MENSAJE.ERROR
                        });
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Loads per-item technical rates from the earthquake shapefile and then from the flood
        /// shapefile, sending each feature to resultados as a TarifaTecnica. The attribute columns
        /// are read by position, so the layout of the shapefile's table is part of the contract.
        /// </summary>
        public override void ResultadosTarifasTecnicas(ArchivosResultados archivos, IResultados resultados)
        {
            try
            {
                // Generic insert defaults to true unless the server type is SQLSERVER or HIVE. A
                // true USE_GENERIC_INSERT setting forces it on, while a false setting leaves the
                // default. For example, SQLSERVER with the setting off gives false, and SQLSERVER
                // with it on gives true.
                bool USE_GENERIC_INSERT = ConfigManager.GetConfig().TypeServerDataBase != TypeServerDataBase.SQLSERVER && ConfigManager.GetConfig().TypeServerDataBase != TypeServerDataBase.HIVE;
                if (ConfigManager.GetConfig().USE_GENERIC_INSERT) 
                {
                    USE_GENERIC_INSERT = ConfigManager.GetConfig().USE_GENERIC_INSERT;
                }
                if (!String.IsNullOrEmpty(archivos.TecnicasSismo))
                {
                    IFeatureSet fs = null;
                    fs = FeatureSet.OpenFile(archivos.TecnicasSismo);
                    fs.FillAttributes();
                    // The row count is passed to TotalIncisos before any insert, so resultados
                    // knows how many items to expect from this file.
                    resultados.TotalIncisos(fs.DataTable.Rows.Count);
                    foreach (IFeature feature in fs.Features)
                    {
                        DataRow currentRow = feature.DataRow;
                        // Columns 0 to 16 map in a fixed order, and GroundUp is read from the last
                        // column whatever the width of the table. NaN values in the numeric
                        // columns become 0. Latitude and longitude come from the geometry
                        // centroid, with Y as latitude and X as longitude.
                        resultados.InsertaResultado(new TarifaTecnica()
                        {
                            RAMO = RAMO.SISMO,
                            TIPO = Convert.ToInt32(currentRow.ItemArray[0]),
                            NUMREG = Convert.ToInt32(currentRow.ItemArray[1]),
                            ZAGR = currentRow.ItemArray[2].ToString(),
                            ASEGURABLE = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[3])) ? 0 : Convert.ToDouble(currentRow.ItemArray[3]),
                            ASEGURADA = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[4])) ? 0 : Convert.ToDouble(currentRow.ItemArray[4]),
                            RETENIDA = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[5])) ? 0 : Convert.ToDouble(currentRow.ItemArray[5]),
                            PR_T = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[6])) ? 0 : Convert.ToDouble(currentRow.ItemArray[6]),
                            PR_R = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[7])) ? 0 : Convert.ToDouble(currentRow.ItemArray[7]),
                            PR_T_AM = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[8])) ? 0 : Convert.ToDouble(currentRow.ItemArray[8]),
                            PR_R_AM = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[9])) ? 0 : Convert.ToDouble(currentRow.ItemArray[9]),
                            PR_T_DEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[10])) ? 0 : Convert.ToDouble(currentRow.ItemArray[10]),
                            PR_R_DEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[11])) ? 0 : Convert.ToDouble(currentRow.ItemArray[11]),
                            PR_T_NODEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[12])) ? 0 : Convert.ToDouble(currentRow.ItemArray[12]),
                            PR_R_NODEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[13])) ? 0 : Convert.ToDouble(currentRow.ItemArray[13]),
                            PMAX_T = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[14])) ? 0 : Convert.ToDouble(currentRow.ItemArray[14]),
                            PMAX_R = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[15])) ? 0 : Convert.ToDouble(currentRow.ItemArray[15]),
                            GroundUp = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[currentRow.ItemArray.Length - 1])) ? 0 : Convert.ToDouble(currentRow.ItemArray[currentRow.ItemArray.Length - 1]),
                            NUMPOLIZA = currentRow.ItemArray[16].ToString(),
                            LATITUD = feature.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = feature.Geometry.Centroid.Coordinate.X
                        }, USE_GENERIC_INSERT);

                    }
                }

                if (!String.IsNullOrEmpty(archivos.TecnicasHidro))
                {
                    // Reads the flood shapefile with the same column layout as the earthquake
                    // block, tagged RAMO.HIDRO. It runs after the earthquake block in the same
                    // try.
                    IFeatureSet fs = FeatureSet.OpenFile(archivos.TecnicasHidro);
                    fs.FillAttributes();
                    DataTable tabla = fs.DataTable;
                    resultados.TotalIncisos(tabla.Rows.Count);
                    foreach (IFeature feature in fs.Features)
                    {
                        DataRow currentRow = feature.DataRow;
                        resultados.InsertaResultado(new TarifaTecnica()
                        {
                            RAMO = RAMO.HIDRO,
                            TIPO = Convert.ToInt32(currentRow.ItemArray[0]),
                            NUMREG = Convert.ToInt32(currentRow.ItemArray[1]),
                            ZAGR = currentRow.ItemArray[2].ToString(),
                            ASEGURABLE = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[3])) ? 0 : Convert.ToDouble(currentRow.ItemArray[3]),
                            ASEGURADA = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[4])) ? 0 : Convert.ToDouble(currentRow.ItemArray[4]),
                            RETENIDA = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[5])) ? 0 : Convert.ToDouble(currentRow.ItemArray[5]),
                            PR_T = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[6])) ? 0 : Convert.ToDouble(currentRow.ItemArray[6]),
                            PR_R = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[7])) ? 0 : Convert.ToDouble(currentRow.ItemArray[7]),
                            PR_T_AM = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[8])) ? 0 : Convert.ToDouble(currentRow.ItemArray[8]),
                            PR_R_AM = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[9])) ? 0 : Convert.ToDouble(currentRow.ItemArray[9]),
                            PR_T_DEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[10])) ? 0 : Convert.ToDouble(currentRow.ItemArray[10]),
                            PR_R_DEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[11])) ? 0 : Convert.ToDouble(currentRow.ItemArray[11]),
                            PR_T_NODEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[12])) ? 0 : Convert.ToDouble(currentRow.ItemArray[12]),
                            PR_R_NODEV = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[13])) ? 0 : Convert.ToDouble(currentRow.ItemArray[13]),
                            PMAX_T = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[14])) ? 0 : Convert.ToDouble(currentRow.ItemArray[14]),
                            PMAX_R = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[15])) ? 0 : Convert.ToDouble(currentRow.ItemArray[15]),
                            GroundUp = Double.IsNaN(Convert.ToDouble(currentRow.ItemArray[currentRow.ItemArray.Length - 1])) ? 0 : Convert.ToDouble(currentRow.ItemArray[currentRow.ItemArray.Length - 1]),
                            NUMPOLIZA = currentRow.ItemArray[16].ToString(),
                            LATITUD = feature.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = feature.Geometry.Centroid.Coordinate.X
                        }, USE_GENERIC_INSERT);
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception is logged and not rethrown. Rows inserted before the failure stay,
                // and the remaining rows, including the whole flood block when the earthquake
                // block fails, are skipped.
                logger.LogError(e, nameof(ResultadosTarifasTecnicas));
            }
        }
    }
}
