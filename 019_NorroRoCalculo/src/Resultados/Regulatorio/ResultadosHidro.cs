/*
 * Normalizes and reads the result files that a hydro evaluation leaves in DirResultados, and turns
 * them into a Resultado. FixFiles renames alternative or English-named outputs to one set of names
 * and removes intermediate XML files. ValidaArchivosResultados records which files exist in an
 * ArchivosResultados, with later checks taking priority. The RecuperaResultados overloads fill
 * resultado.HIDRO: premiums come from the results XML or workbook, insured values from the values
 * XML and periods from the PML XML, and the hydro messages are then rebuilt from the error file.
 * FechaFinalizacion, inherited from the base class, is shared state that several of these steps
 * overwrite with a file's creation time.
 */
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;

namespace NorroRo.Calculo.Resultados.Regulatorio
{
    public class ResultadosHidro : ResultadosBase
    {
        public ResultadosHidro(ILogger logger)
            : base(logger)
        {
        }

        /// <summary>
        /// Does nothing unless ramo is HIDRO or AMBOS. The returned ArchivosResultados has no path
        /// set by this method.
        /// </summary>
        public override ArchivosResultados FixFiles(RAMO ramo, string suffix = "")
        {
            var result = new ArchivosResultados();

            if (ramo == RAMO.HIDRO || ramo == RAMO.AMBOS)
            {
                // Each source is moved only if it is present. The three Total sources share one
                // destination, and so do the three Retained sources. File.Move without overwrite
                // throws an IOException when the destination already exists, so at most one file
                // of each group may be present when this runs.
                if (File.Exists(Path.Combine(DirResultados, "ERNFTSE.dat")))
                    File.Move(Path.Combine(DirResultados, "ERNFTSE.dat"), Path.Combine(DirResultados, "ERNFTSE.sqm"));
                if (File.Exists(Path.Combine(DirResultados, "Archivo fuentes Total.csv")))
                    File.Move(Path.Combine(DirResultados, "Archivo fuentes Total.csv"), Path.Combine(DirResultados, "ERNFTST.sqm"));
                if (File.Exists(Path.Combine(DirResultados, "Archivo fuentes Total.dat")))
                    File.Move(Path.Combine(DirResultados, "Archivo fuentes Total.dat"), Path.Combine(DirResultados, "ERNFTST.sqm"));
                if (File.Exists(Path.Combine(DirResultados, "File Sources Total.dat")))
                    File.Move(Path.Combine(DirResultados, "File Sources Total.dat"), Path.Combine(DirResultados, "ERNFTST.sqm"));
                if (File.Exists(Path.Combine(DirResultados, "Archivo fuentes Retenido.csv")))
                    File.Move(Path.Combine(DirResultados, "Archivo fuentes Retenido.csv"), Path.Combine(DirResultados, "ERNFTSR.sqm"));
                if (File.Exists(Path.Combine(DirResultados, "Archivo fuentes Retenido.dat")))
                    File.Move(Path.Combine(DirResultados, "Archivo fuentes Retenido.dat"), Path.Combine(DirResultados, "ERNFTSR.sqm"));
                if (File.Exists(Path.Combine(DirResultados, "File Sources Retained.dat")))
                    File.Move(Path.Combine(DirResultados, "File Sources Retained.dat"), Path.Combine(DirResultados, "ERNFTSR.sqm"));

                // These two moves pass overwrite true, so either source replaces an existing
                // location-results file. If both sources exist, the English-named one is moved
                // second and ends up as the kept file.
                if (File.Exists(Path.Combine(DirResultados, "Resultados por ubicación.res")))
                    File.Move(Path.Combine(DirResultados, "Resultados por ubicación.res"), Path.Combine(DirResultados, "Resultados por ubicación Ver 1.0.4.res"), true);
                if (File.Exists(Path.Combine(DirResultados, "ResultsbyLocation.res")))
                    File.Move(Path.Combine(DirResultados, "ResultsbyLocation.res"), Path.Combine(DirResultados, "Resultados por ubicación Ver 1.0.4.res"), true);
                string ubicaciones = "Resultados por ubicación Ver 1.0.4.res";
                string tmp = "Resultados por ubicación Ver 1.0.4_tmp.res";
                // Rewrites the location results from UTF-8 into ASCII through a temporary file and
                // then swaps the copy in. Encoding.ASCII writes any character of the content
                // outside ASCII as a question mark. The file's own name is not changed.
                if (File.Exists(Path.Combine(DirResultados, ubicaciones)))
                {
                    using (var sr = new StreamReader(Path.Combine(DirResultados, ubicaciones), Encoding.UTF8))
                    using (var sw = new StreamWriter(Path.Combine(DirResultados, tmp), false, Encoding.ASCII))
                    {
                        string? line;
                        while ((line = sr.ReadLine()) != null)
                            sw.WriteLine(line);
                        sr.Close();
                        sw.Close();
                    }
                    // The original must be deleted first because the following File.Move has no
                    // overwrite flag and would throw while the original is still in place.
                    File.Delete(Path.Combine(DirResultados, ubicaciones));
                    File.Move(Path.Combine(DirResultados, tmp), Path.Combine(DirResultados, ubicaciones));
                }

                // These moves give the Spanish names, which ValidaArchivosResultados also checks.
                // An existing destination makes the move throw.
                if (File.Exists(Path.Combine(DirResultados, "General results.xlsx")))
                    File.Move(Path.Combine(DirResultados, "General results.xlsx"), Path.Combine(DirResultados, "Resultados Generales.xlsx"));
                if (File.Exists(Path.Combine(DirResultados, "File of Errors.txt")))
                    File.Move(Path.Combine(DirResultados, "File of Errors.txt"), Path.Combine(DirResultados, "Archivo de Errores.txt"));

                // Removes the intermediate XML results and the ground-up sources CSV. After this,
                // a ValidaArchivosResultados call cannot find Resultados.xml, Results.xml,
                // Valores.xml, Values.xml or PML.xml, so the workbook is left as the only results
                // source and no values or PML path is set.
                if (File.Exists(Path.Combine(DirResultados, "Valores.xml")))
                    File.Delete(Path.Combine(DirResultados, "Valores.xml"));
                if (File.Exists(Path.Combine(DirResultados, "Values.xml")))
                    File.Delete(Path.Combine(DirResultados, "Values.xml"));
                if (File.Exists(Path.Combine(DirResultados, "Resultados.xml")))
                    File.Delete(Path.Combine(DirResultados, "Resultados.xml"));
                if (File.Exists(Path.Combine(DirResultados, "Results.xml")))
                    File.Delete(Path.Combine(DirResultados, "Results.xml"));
                if (File.Exists(Path.Combine(DirResultados, "PML.xml")))
                    File.Delete(Path.Combine(DirResultados, "PML.xml"));
                if (File.Exists(Path.Combine(DirResultados, "Archivo fuentes Ground-Up.csv")))
                    File.Delete(Path.Combine(DirResultados, "Archivo fuentes Ground-Up.csv"));
            }

            return result;
        }

        /// <summary>
        /// Each existing file found later overwrites the earlier choice. For results the priority
        /// is the workbook, then Resultados001.xml, then Results.xml, then Resultados.xml. For
        /// errors, File of Errors.txt beats Archivo de Errores.txt, which beats 2Error001.txt.
        /// Paths stay unset when nothing matches, and nothing at all is set unless ramo is HIDRO or
        /// AMBOS.
        /// </summary>
        public override ArchivosResultados ValidaArchivosResultados(RAMO ramo)
        {
            var archivos = new ArchivosResultados();

            if (ramo == RAMO.HIDRO || ramo == RAMO.AMBOS)
            {
                if (File.Exists(Path.Combine(DirResultados, "Resultados.xml")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Resultados.xml");
                if (File.Exists(Path.Combine(DirResultados, "Results.xml")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Results.xml");
                if (File.Exists(Path.Combine(DirResultados, "Resultados001.xml")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Resultados001.xml");
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales.xlsx")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Resultados Generales.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "Valores.xml")))
                    archivos.TecnicasHidro = Path.Combine(DirResultados, "Valores.xml");
                if (File.Exists(Path.Combine(DirResultados, "Values.xml")))
                    archivos.TecnicasHidro = Path.Combine(DirResultados, "Values.xml");

                if (File.Exists(Path.Combine(DirResultados, "PML.xml")))
                    archivos.PMLHidro = Path.Combine(DirResultados, "PML.xml");

                if (File.Exists(Path.Combine(DirResultados, "2Error001.txt")))
                    archivos.AdvertenciasErrores = Path.Combine(DirResultados, "2Error001.txt");
                if (File.Exists(Path.Combine(DirResultados, "Archivo de Errores.txt")))
                    archivos.AdvertenciasErrores = Path.Combine(DirResultados, "Archivo de Errores.txt");
                if (File.Exists(Path.Combine(DirResultados, "File of Errors.txt")))
                    archivos.AdvertenciasErrores = Path.Combine(DirResultados, "File of Errors.txt");

                // File.Exists returns false for a null path, so when no results file was found the
                // finish time falls back to the current clock.
                if (File.Exists(archivos.ResultadosHidro))
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
                else
                    FechaFinalizacion = DateTime.Now;
            }

            return archivos;
        }

        /// <summary>
        /// Reads ResultadosHidro through the XML reader; the overload that takes ramo is the one
        /// that switches to the workbook reader. Once a results path is set, TecnicasHidro and
        /// PMLHidro must be set too, because both files are loaded unconditionally. The messages
        /// are rebuilt even when there is no results path.
        /// </summary>
        public override void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado)
        {
            if (!string.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                resultado.HIDRO = new ResultadoEvaluacion();
                Resultados_(archivos, ref resultado);
                Resultados_Tecnicos(archivos, ref resultado);
                PML_(archivos, ref resultado);
            }
            Notificaciones_Advertencias_Errores(archivos, ref resultado);
        }

        public override void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado, RAMO ramo)
        {
            if (!string.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                resultado.HIDRO = new ResultadoEvaluacion();
                // The choice rests on the path containing .xlsx anywhere in it. Whichever reader
                // runs, PML_ runs afterwards and may overwrite the PML_Total and PML_Retenido
                // values that the workbook reader set.
                if (archivos.ResultadosHidro.Contains(".xlsx"))
                {
                    Resultados_Excel(archivos, resultado.HIDRO);
                }
                else
                {
                    Resultados_(archivos, ref resultado);
                }
                Resultados_Tecnicos(archivos, ref resultado);
                PML_(archivos, ref resultado);
            }
            Notificaciones_Advertencias_Errores(archivos, ref resultado);
        }

        /// <summary>
        /// Replaces resultado.HIDRO with an empty ResultadoEvaluacion and rebuilds only the
        /// messages; no premiums, values or periods are read.
        /// </summary>
        public override void RecuperaAnalisis(ArchivosResultados archivos, ref Resultado resultado)
        {
            if (!string.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                resultado.HIDRO = new ResultadoEvaluacion();
                Notificaciones_Advertencias_Errores(archivos, ref resultado);
            }
        }

        #region PRIVATE
        /// <summary>
        /// Picks a file's encoding from its byte-order mark and falls back to ASCII. The UTF-32LE
        /// test must come before the UTF-16LE test, because the UTF-16LE mark is a prefix of the
        /// UTF-32LE mark. In a file shorter than four bytes the unread positions stay zero, so an
        /// empty file ends up as ASCII.
        /// </summary>
        public static Encoding GetEncoding(string filename)
        {
            // Read the BOM
            var bom = new byte[4];
            using (var file = new FileStream(filename, FileMode.Open, FileAccess.Read))
                file.Read(bom, 0, 4);

            // Analyze the BOM
            if (bom[0] == 0x2b && bom[1] == 0x2f && bom[2] == 0x76) return Encoding.UTF7;
            if (bom[0] == 0xef && bom[1] == 0xbb && bom[2] == 0xbf) return Encoding.UTF8;
            if (bom[0] == 0xff && bom[1] == 0xfe && bom[2] == 0 && bom[3] == 0) return Encoding.UTF32; //UTF-32LE
            if (bom[0] == 0xff && bom[1] == 0xfe) return Encoding.Unicode; //UTF-16LE
            if (bom[0] == 0xfe && bom[1] == 0xff) return Encoding.BigEndianUnicode; //UTF-16BE
            if (bom[0] == 0 && bom[1] == 0 && bom[2] == 0xfe && bom[3] == 0xff) return new UTF32Encoding(true, true); //UTF-32BE
            return Encoding.ASCII;
        }
        private void Notificaciones_Advertencias_Errores(ArchivosResultados archivos, ref Resultado resultado)
        {
            if (resultado.Mensajes == null)
                resultado.Mensajes = new List<MensajePATM>();
            resultado.Mensajes.RemoveAll(i => i.Ramo == RAMO.HIDRO || i.Ramo == RAMO.SISMO);

            var mensajes = new List<string>();
            string archivo = archivos.AdvertenciasErrores;
            if (System.IO.File.Exists(archivo))
            {
                foreach (string msj in System.IO.File.ReadAllLines(archivo, Encoding.Default).ToList())
                    mensajes.Add(msj);
            }
            else
                return;

            resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[1], Ramo = RAMO.HIDRO });

            if (string.IsNullOrEmpty(mensajes[2]))
            {
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[3], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[4], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[5], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[6], Ramo = RAMO.HIDRO });
            }
            else
            {
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[2], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[3], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[4], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = mensajes[5], Ramo = RAMO.HIDRO });
            }

            int i = 0;

            bool tieneErrores = false;
            if (mensajes[13] != "")
            {
                tieneErrores = true;
                i = string.IsNullOrEmpty(mensajes[2]) ? (12) : (11);
                do
                {
                    i++;
                    // The record number is the second-to-last whitespace-separated token of the
                    // header line. For a header reading a b 7 c, the prefix becomes Registro: 7 -.
                    // A header needs at least two tokens.
                    string[] parts = mensajes[i].Split(new char[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                    string registro = "Registro: " + parts[parts.Length - 2] + " - ";
                    // Each non-blank line after a header is one message for that record. The loop
                    // stops when the next line is blank or the file ends.
                    do
                    {
                        i++;
                        // The counts cover every ERROR in resultado.Mensajes, including errors of
                        // other ramos that were not cleared above. If eleven or more errors
                        // already exist, the method returns before adding any. Otherwise the tenth
                        // error adds the overflow notice, which has no Ramo set, and ends the
                        // method, so warnings are skipped as well.
                        if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ERROR) >= 11)
                            return;
                        resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.ERROR, Mensaje = registro + mensajes[i], Ramo = RAMO.HIDRO });
                        if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ERROR) >= 10)
                        {
                            resultado.Mensajes.Add(new MensajePATM { Mensaje = "El numero de errores supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de errores.", Nivel = TIPO_MENSAJE.ERROR });
                            return;
                        }
                    } while (i + 1 < mensajes.Count() && mensajes[i + 1] != "");

                    // Records are separated by a blank line plus one further line. With the last
                    // message at line k and line k+1 blank, i becomes k+2 and the loop tests line
                    // k+3. If that line is not blank, the next i++ makes it the new header.
                    i += 2;
                } while (i + 1 < mensajes.Count() && mensajes[i + 1] != "");
            }

            if (tieneErrores)
            {
                // The error section ends with i at k+2 and line k+3 blank. Adding 6 and then the
                // loop's i++ puts the first warning header at line k+9. The two breaks end quietly
                // when the file runs out before a header or after a record.
                i += 6;
                do
                {
                    i++;
                    if (mensajes.Count <= i) break;// No se si en algún caso quedan advertencias ocultas por el de errores
                    string[] parts = mensajes[i].Split(new char[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                    string registro = "Registro: " + parts[parts.Length - 2] + " - ";
                    do
                    {
                        i++;
                        // Warnings have the same cap: once resultado.Mensajes holds ten warnings,
                        // the overflow notice is added and the method ends.
                        resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.ADVERTENCIA, Mensaje = registro + mensajes[i], Ramo = RAMO.HIDRO });
                        if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ADVERTENCIA) >= 10)
                        {
                            resultado.Mensajes.Add(new MensajePATM { Mensaje = "El numero de advertencias supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de advertencias.", Nivel = TIPO_MENSAJE.ADVERTENCIA });
                            return;
                        }
                    } while (i + 1 < mensajes.Count() && mensajes[i + 1] != "");
                    i += 2;
                    if (i + 1 >= mensajes.Count())
                        break;// No se si en algún caso quedan advertencias ocultas por el de errores
                } while (mensajes[i + 1] != "");
                // When errors were present the method ends here, so the warning block below
                // applies only to files without an error section.
                return;
            }

            if (mensajes.Count() >= 20)
            {
                i = string.IsNullOrEmpty(mensajes[2]) ? (18) : (17);
                do
                {
                    i++;
                    string[] parts = mensajes[i].Split(new char[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                    string registro = "Registro: " + parts[parts.Length - 2] + " - ";
                    do
                    {
                        i++;
                        resultado.Mensajes.Add(new MensajePATM { Nivel = TIPO_MENSAJE.ADVERTENCIA, Mensaje = registro + mensajes[i], Ramo = RAMO.HIDRO });
                        if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ADVERTENCIA) >= 10)
                        {
                            resultado.Mensajes.Add(new MensajePATM { Mensaje = "El numero de advertencias supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de advertencias.", Nivel = TIPO_MENSAJE.ADVERTENCIA });
                            return;
                        }
                    } while (i + 1 < mensajes.Count() && mensajes[i + 1] != "");
                    i += 2;
                } while (i + 1 < mensajes.Count() && mensajes[i + 1] != "");
            }
        }

        private void Resultados_Tecnicos(ArchivosResultados archivos, ref Resultado resultado)
        {
            var xmldoc = new XmlDocument();
            xmldoc.Load(archivos.TecnicasHidro);
            if (archivos.TecnicasHidro.Contains("Values"))
            {
                resultado.HIDRO.ValorAsegurable = Convert.ToDouble(QuitaMoneda(xmldoc.SelectSingleNode("//TBValores[position()=1]/Value").InnerText));
                resultado.HIDRO.ValorAsegurado = Convert.ToDouble(QuitaMoneda(xmldoc.SelectSingleNode("//TBValores[position()=2]/Value").InnerText));
                resultado.HIDRO.ValorRetenido = Convert.ToDouble(QuitaMoneda(xmldoc.SelectSingleNode("//TBValores[position()=3]/Value").InnerText));
            }
            else
            {
                resultado.HIDRO.ValorAsegurable = Convert.ToDouble(QuitaMoneda(xmldoc.SelectSingleNode("//TBValores[position()=1]/Valor").InnerText));
                resultado.HIDRO.ValorAsegurado = Convert.ToDouble(QuitaMoneda(xmldoc.SelectSingleNode("//TBValores[position()=2]/Valor").InnerText));
                resultado.HIDRO.ValorRetenido = Convert.ToDouble(QuitaMoneda(xmldoc.SelectSingleNode("//TBValores[position()=3]/Valor").InnerText));
            }
        }

        /// <summary>
        /// Takes the Valor elements in document order, or the Value elements when there is no
        /// Valor. The first is the total premium and the second the retained premium; the third is
        /// skipped, and a fourth, when present, is the ground-up premium. At least two nodes are
        /// needed. A missing file leaves HIDRO's premiums at their defaults; otherwise
        /// FechaFinalizacion is reset to the file's creation time.
        /// </summary>
        private void Resultados_(ArchivosResultados archivos, ref Resultado resultado)
        {
            var xmldoc = new XmlDocument();

            if (File.Exists(archivos.ResultadosHidro))
            {
                xmldoc.Load(archivos.ResultadosHidro);
                var nodos = xmldoc.SelectNodes("//Valor");
                if (nodos.Count == 0)
                    nodos = xmldoc.SelectNodes("//Value");
                resultado.HIDRO.Prima_Total = Convert.ToDouble(QuitaMoneda(nodos[0].InnerXml));
                resultado.HIDRO.Prima_Retenida = Convert.ToDouble(QuitaMoneda(nodos[1].InnerXml));
                if (nodos.Count > 3)
                    resultado.HIDRO.Prima_GroundUp = Convert.ToDouble(QuitaMoneda(nodos[3].InnerXml));
                FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
            }
        }

        /// <summary>
        /// Reads fixed cells of the RESULTADOS GENERALES sheet through OLE DB. With HDR=NO the
        /// first row of each range is data rather than column names, so a single-cell range yields
        /// one row, read as Rows[0][0]. Fill opens and closes the connection for each query.
        /// </summary>
        private void Resultados_Excel(ArchivosResultados archivos, ResultadoEvaluacion resultado)
        {
            string conexion = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + archivos.ResultadosHidro + ";" + "Extended Properties='Excel 12.0 Xml;HDR=NO'";
            using (var con = new OleDbConnection(conexion))
            {
                DataTable dt = new DataTable();

                OleDbCommand cmd = new OleDbCommand($"SELECT * FROM [RESULTADOS GENERALES$F6:F6]", con);
                using (OleDbDataAdapter sda = new OleDbDataAdapter())
                {
                    sda.SelectCommand = cmd;
                    sda.Fill(dt);
                }
                // The cut-off date, the evaluation date and the version are kept as the cell text
                // without parsing.
                resultado.FechaCorte = dt.Rows[0][0].ToString();

                cmd = new OleDbCommand($"SELECT * FROM [RESULTADOS GENERALES$F4:F4]", con);
                dt = new DataTable();
                using (OleDbDataAdapter sda = new OleDbDataAdapter())
                {
                    sda.SelectCommand = cmd;
                    sda.Fill(dt);
                }
                resultado.FechaEvaluacion = dt.Rows[0][0].ToString();

                cmd = new OleDbCommand($"SELECT * FROM [RESULTADOS GENERALES$C56:C56]", con);
                dt = new DataTable();
                using (OleDbDataAdapter sda = new OleDbDataAdapter())
                {
                    sda.SelectCommand = cmd;
                    sda.Fill(dt);
                }
                resultado.Version = dt.Rows[0][0].ToString();

                // Totales
                cmd = new OleDbCommand($"SELECT * FROM [RESULTADOS GENERALES$D23:D26]", con);
                dt = new DataTable();
                using (OleDbDataAdapter sda = new OleDbDataAdapter())
                {
                    sda.SelectCommand = cmd;
                    sda.Fill(dt);
                }
                // The four rows of D23:D26 map in order to total premium, earned, unearned and
                // PML, so the range must return four rows.
                resultado.Prima_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));
                resultado.Devengado_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[1][0].ToString()));
                resultado.NoDevengado_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[2][0].ToString()));
                resultado.PML_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[3][0].ToString()));

                // Retenidos
                cmd = new OleDbCommand($"SELECT * FROM [RESULTADOS GENERALES$D32:D35]", con);
                dt = new DataTable();
                using (OleDbDataAdapter sda = new OleDbDataAdapter())
                {
                    sda.SelectCommand = cmd;
                    sda.Fill(dt);
                }
                // D32:D35 follows the same four-row order as the totals, here for the retained
                // figures.
                resultado.Prima_Retenida = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));
                resultado.Devengado_Retenido = Convert.ToDouble(QuitaMoneda(dt.Rows[1][0].ToString()));
                resultado.NoDevengado_Retenido = Convert.ToDouble(QuitaMoneda(dt.Rows[2][0].ToString()));
                resultado.PML_Retenido = Convert.ToDouble(QuitaMoneda(dt.Rows[3][0].ToString()));

                // This overwrites the finish time that ValidaArchivosResultados set, using the
                // same workbook's creation time.
                FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
            }
        }

        /// <summary>
        /// Builds resultado.HIDRO.Periodos from the TR, Total and Ret children of every PML element
        /// and keeps only entries whose TR is not 0. Numero counts kept entries only: for TR values
        /// 0, 100 and 1500, the periods are 100 as Numero 0 and 1500 as Numero 1. The period with
        /// TR 1500 then sets PML_Total and PML_Retenido. Without such a period, those fields keep
        /// whatever an earlier reader set.
        /// </summary>
        private void PML_(ArchivosResultados archivos, ref Resultado resultado)
        {
            var xmldoc = new XmlDocument();
            xmldoc.Load(archivos.PMLHidro);
            resultado.HIDRO.Periodos = new List<Periodo>();
            var periodos = xmldoc.SelectNodes("//PML");
            int j = 0;
            foreach (XmlNode periodo in periodos)
            {
                var per = new Periodo();
                per.Numero = j;
                per.Anio = Convert.ToInt32(periodo.SelectSingleNode("./TR").InnerText);
                per.Total = Convert.ToDouble(periodo.SelectSingleNode("./Total").InnerText);
                per.Retenido = Convert.ToDouble(periodo.SelectSingleNode("./Ret").InnerText);
                if (per.Anio != 0)
                {
                    resultado.HIDRO.Periodos.Add(per);
                    j++;
                }

            }
            var periodo1500 = resultado.HIDRO.Periodos.FirstOrDefault(x => x.Anio == 1500);
            if (periodo1500 != null)
            {
                resultado.HIDRO.PML_Total = periodo1500.Total;
                resultado.HIDRO.PML_Retenido = periodo1500.Retenido;
            }
        }
        #endregion
    }
}
