/*
 * Finds the result files an analysis leaves in DirResultados and turns them into a Resultado. The
 * Valida* methods check for English and Spanish file names, store the paths they find in an
 * ArchivosResultados, and set FechaFinalizacion from a file's creation time. The Recupera*,
 * Notificaciones and ResultadosPerdidasUbicacion methods then parse those paths: XML files fill
 * resultado.HIDRO, a fixed-layout text file gives the messages, and a whitespace-separated
 * location file gives the ESCENARIO totals. FixFiles renames and rewrites raw outputs and deletes
 * the XML files. A Valida* call has to come first, because the parse methods only read the paths
 * it fills.
 */
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Resultados;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;

namespace NorroRo.Calculo.Resultados.R_Core
{
    /// <summary>
    /// Handles the RAMO.HIDRO case. Each override reads DirResultados and writes FechaFinalizacion,
    /// both of which come from ResultadosBase.
    /// </summary>
    public class ResultadosCore_RHMEX : ResultadosBase
    {
        /// <summary>
        /// Passes the logger to the base class. The catch block in ResultadosPerdidasUbicacion logs
        /// to it through the inherited logger field.
        /// </summary>
        public ResultadosCore_RHMEX(ILogger logger) : base(logger) { }
        /// <summary>
        /// Looks only for the error and warning file. It returns an ArchivosResultados that has at
        /// most AdvertenciasErrores set.
        /// </summary>
        public override ArchivosResultados ValidaArchivosAnalisis()
        {
            ArchivosResultados archivos = new ArchivosResultados();
            // The checks run in order and each match overwrites the one before. If several names
            // exist, the priority is "Archivo de Errores.txt", then "File of Errores.txt", then
            // "PortfolioErrors.txt".
            if (File.Exists(Path.Combine(this.DirResultados, "PortfolioErrors.txt")))
            {
                archivos.AdvertenciasErrores = Path.Combine(this.DirResultados, "PortfolioErrors.txt");
            }
            if (File.Exists(Path.Combine(this.DirResultados, "File of Errores.txt")))
            {
                archivos.AdvertenciasErrores = Path.Combine(this.DirResultados, "File of Errores.txt");
            }
            if (File.Exists(Path.Combine(this.DirResultados, "Archivo de Errores.txt")))
            {
                archivos.AdvertenciasErrores = Path.Combine(this.DirResultados, "Archivo de Errores.txt");
            }

            // When none of the three files exists, AdvertenciasErrores remains unset, and the
            // current time is used for this timestamp.
            FechaFinalizacion = File.Exists(archivos.AdvertenciasErrores) ? File.GetCreationTime(archivos.AdvertenciasErrores) : DateTime.Now;
            return archivos;
        }
        /// <summary>
        /// Moves raw outputs to the names later steps expect. It always returns an empty
        /// ArchivosResultados, and for any ramo other than HIDRO or AMBOS it does nothing.
        /// </summary>
        public override ArchivosResultados FixFiles(RAMO ramo, string suffix = "")
        {
            ArchivosResultados archivos = new ArchivosResultados();
            if (ramo == RAMO.HIDRO || ramo == RAMO.AMBOS)
            {
                // The .dat outputs are renamed to .sqm. The Spanish and English names of the same
                // output go to the same target, so "Archivo fuentes Total.dat" and "File Sources
                // Total.dat" both become ERNFTST.sqm. The two-argument File.Move does not
                // overwrite, so it throws if the target already exists.
                if (File.Exists(Path.Combine(this.DirResultados, "ERNFTSE.dat")))
                {
                    File.Move(Path.Combine(this.DirResultados, "ERNFTSE.dat"), Path.Combine(this.DirResultados, "ERNFTSE.sqm"));
                }
                if (File.Exists(Path.Combine(this.DirResultados, "Archivo fuentes Total.dat")))
                {
                    File.Move(Path.Combine(this.DirResultados, "Archivo fuentes Total.dat"), Path.Combine(this.DirResultados, "ERNFTST.sqm"));
                }
                if (File.Exists(Path.Combine(this.DirResultados, "File Sources Total.dat")))
                {
                    File.Move(Path.Combine(this.DirResultados, "File Sources Total.dat"), Path.Combine(this.DirResultados, "ERNFTST.sqm"));
                }
                if (File.Exists(Path.Combine(this.DirResultados, "Archivo fuentes Retenido.dat")))
                {
                    File.Move(Path.Combine(this.DirResultados, "Archivo fuentes Retenido.dat"), Path.Combine(this.DirResultados, "ERNFTSR.sqm"));
                }
                if (File.Exists(Path.Combine(this.DirResultados, "File Sources Retained.dat")))
                {
                    File.Move(Path.Combine(this.DirResultados, "File Sources Retained.dat"), Path.Combine(this.DirResultados, "ERNFTSR.sqm"));
                }

                // resultadosOld is the name the location file is moved to. resultadosNew is the
                // copy that the block below writes.
                var resultadosOld = @"Resultados por ubicación Ver 1.0.4.res";
                var resultadosNew = @"Resultados por ubicación Ver 1.0.4_tmp.res";
                // This File.Move has overwrite set to true, so a leftover resultadosOld from an
                // earlier run is replaced instead of causing an error.
                if (File.Exists(Path.Combine(this.DirResultados, "Resultados por ubicación.res")))
                {
                    File.Move(Path.Combine(this.DirResultados, "Resultados por ubicación.res"), Path.Combine(this.DirResultados, resultadosOld), true);
                }
                if (File.Exists(Path.Combine(this.DirResultados, "ResultsbyLocation.res")))                
                {
                    File.Move(Path.Combine(this.DirResultados, "ResultsbyLocation.res"), Path.Combine(this.DirResultados, resultadosOld), true);
                }

                if (File.Exists(Path.Combine(this.DirResultados, "Resultados por ubicación.res")))
                {
                    File.Move(Path.Combine(this.DirResultados, "Resultados por ubicación.res"), Path.Combine(this.DirResultados, resultadosOld));
                }


                // Skipped if none of the source names existed.
                if (File.Exists(Path.Combine(this.DirResultados, resultadosOld)))
                using (var fileToFix = new StreamReader(Path.Combine(this.DirResultados, resultadosOld), Encoding.UTF8))
                {
                    var agregar = true;
                    String line;
                    // The second argument is true, so the writer appends. A resultadosNew file
                    // that already exists keeps its old content, and the new text is added after
                    // it.
                    using (var sw = new StreamWriter(Path.Combine(this.DirResultados, resultadosNew), agregar, Encoding.ASCII))
                    {
                        while ((line = fileToFix.ReadLine()) != null)
                        {
                            // Write adds no line terminator, so every line of the source is joined
                            // into one continuous line of text.
                            sw.Write(line);
                        }
                        fileToFix.Close();
                        sw.Close();
                    }
                }
                // Deletes the English and Spanish result XML files and PML.xml.
                // ValidaArchivosResultados will find none of them after this step.
                if (File.Exists(Path.Combine(this.DirResultados, "Valores.xml")))
                {
                    File.Delete(Path.Combine(this.DirResultados, "Valores.xml"));
                }
                if (File.Exists(Path.Combine(this.DirResultados, "Values.xml")))
                {
                    File.Delete(Path.Combine(this.DirResultados, "Values.xml"));
                }
                if (File.Exists(Path.Combine(this.DirResultados, "Resultados.xml")))
                {
                    File.Delete(Path.Combine(this.DirResultados, "Resultados.xml"));
                }
                if (File.Exists(Path.Combine(this.DirResultados, "Results.xml")))
                {
                    File.Delete(Path.Combine(this.DirResultados, "Results.xml"));
                }

                if (File.Exists(Path.Combine(this.DirResultados, "PML.xml")))
                {
                    File.Delete(Path.Combine(this.DirResultados, "PML.xml"));
                }
            }
            return archivos;
        }
        
        /// <summary>
        /// Goes through UTF-8 bytes and then Encoding.Convert. Any non-ASCII character is replaced
        /// with '?', so "año" becomes "a?o".
        /// </summary>
        public static string UTF8toASCII(string text)
        {
            // Convert a UTF8 string to an ASCII string - for a string containing only ASCII characters (Chars 0-127)
            byte[] utf8Bytes = System.Text.Encoding.UTF8.GetBytes(text);
            byte[] asciiBytes = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.ASCII, utf8Bytes);
            return System.Text.Encoding.ASCII.GetString(asciiBytes);
        }
        /// <summary>
        /// Records the HIDRO XML paths and sets FechaFinalizacion. For other ramo values it returns
        /// an empty object and leaves FechaFinalizacion as it was.
        /// </summary>
        public override ArchivosResultados ValidaArchivosResultados(RAMO ramo)
        {
            ArchivosResultados archivos = new ArchivosResultados();
            if (ramo == RAMO.HIDRO || ramo == RAMO.AMBOS)
            {
                if (File.Exists(Path.Combine(this.DirResultados, "Results.xml")))
                {
                    archivos.ResultadosHidro = Path.Combine(this.DirResultados, "Results.xml");
                }
                if (File.Exists(Path.Combine(this.DirResultados, "Values.xml")))
                {
                    archivos.TecnicasHidro = Path.Combine(this.DirResultados, "Values.xml");
                }
                // The Spanish names are checked after the English ones. If both exist,
                // Resultados.xml and Valores.xml win.
                if (File.Exists(Path.Combine(this.DirResultados, "Resultados.xml")))
                {
                    archivos.ResultadosHidro = Path.Combine(this.DirResultados, "Resultados.xml");
                }
                if (File.Exists(Path.Combine(this.DirResultados, "Valores.xml")))
                {
                    archivos.TecnicasHidro = Path.Combine(this.DirResultados, "Valores.xml");
                }
                if (File.Exists(Path.Combine(this.DirResultados, "PML.xml")))
                {
                    archivos.PMLHidro = Path.Combine(this.DirResultados, "PML.xml");
                }
                // File.Exists returns false for a null path. That means "no results file" falls
                // back to the current time.
                if (File.Exists(archivos.ResultadosHidro))
                {
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
                }
                else
                {
                    FechaFinalizacion = DateTime.Now;
                }
            }
            return archivos;
        }

        /// <summary>
        /// Only runs when ResultadosHidro is set. HIDRO is replaced with a new ResultadoEvaluacion,
        /// and then the premiums, the Valor* fields, the PML periods and the messages are filled in
        /// order. TecnicasHidro and PMLHidro must also name readable files, or XmlDocument.Load
        /// throws.
        /// </summary>
        public override void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado)
        {
            if (!String.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                resultado.HIDRO = new ResultadoEvaluacion();
                this.Resultados_(archivos, ref resultado);
                this.Resultados_Tecnicos(archivos, ref resultado);
                this.PML_(archivos, ref resultado);
                this.Notificaciones_Advertencias_Errores(archivos, ref resultado);
            }
        }
        /// <summary>
        /// Does the same work as the overload above. The ramo argument does not change the result.
        /// </summary>
        public override void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado, RAMO ramo)
        {
            if (!String.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                resultado.HIDRO = new ResultadoEvaluacion();
                this.Resultados_(archivos, ref resultado);
                this.Resultados_Tecnicos(archivos, ref resultado);
                this.PML_(archivos, ref resultado);
                this.Notificaciones_Advertencias_Errores(archivos, ref resultado);
            }
        }
        /// <summary>
        /// Reads only the message file, which is set by ValidaArchivosAnalisis. HIDRO is still
        /// reset to a new ResultadoEvaluacion.
        /// </summary>
        public override void RecuperaAnalisis(ArchivosResultados archivos, ref Resultado resultado)
        {

            if (!String.IsNullOrEmpty(archivos.AdvertenciasErrores))
            {
                resultado.HIDRO = new ResultadoEvaluacion();
                this.Notificaciones_Advertencias_Errores(archivos, ref resultado);

            }
        }
        /// <summary>
        /// Parses a text file with a fixed layout by line index. The header lines give notices,
        /// then come blocks of errors and warnings. Each block is a heading line followed by detail
        /// lines and ends with a blank line.
        /// </summary>
        private void Notificaciones_Advertencias_Errores(ArchivosResultados archivos, ref Resultado resultado)
        {
            if (resultado.Mensajes == null)
            {
                resultado.Mensajes = new List<MensajePATM>();
            }
            // Old HIDRO and SISMO messages are removed before the file is checked. If the file is
            // missing, the method returns with those messages already cleared.
            resultado.Mensajes.RemoveAll(i => i.Ramo == RAMO.HIDRO || i.Ramo == RAMO.SISMO);


            List<String> lineas = new List<string>();
            var txtFile = archivos.AdvertenciasErrores;
            if (File.Exists(txtFile))
            {
                foreach (string line in File.ReadAllLines(
                    txtFile, Encoding.Default).ToList())
                {
                    lineas.Add(line);
                }
            }
            else
            { return; }
            resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[1], Ramo = RAMO.HIDRO });
            if (String.IsNullOrEmpty(lineas[2]))
            {
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[3], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[4], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[5], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[6], Ramo = RAMO.HIDRO });
            }
            else
            {
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[2], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[3], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[4], Ramo = RAMO.HIDRO });
                resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.NOTIFICACION, Mensaje = lineas[5], Ramo = RAMO.HIDRO });
            }

            int i = 0;
            bool hayAdv = false;
            if (lineas[13] != "")
            {
                hayAdv = true;
                i = String.IsNullOrEmpty(lineas[2]) ? 12 : 11;
                {
                    do
                    {
                        i++;
                        // The heading is split on spaces and tabs, and the second-to-last token
                        // becomes the record label. For example, a heading "A B 7 C" gives the
                        // prefix "Registro: 7 - ".
                        var tokensEncabezado = lineas[i].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                        var rto = "Registro: " + tokensEncabezado[tokensEncabezado.Length - 2] + " - ";
                        do
                        {
                            i++;
                            // The overflow notice added below is also at ERROR level. After the
                            // 10th error it raises the count to 11, so every later detail line is
                            // skipped here. The loop still moves i forward to the end of the
                            // block.
                            if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ERROR) >= 11)
                            {
                                continue;
                            }
                            resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.ERROR, Mensaje = rto + lineas[i], Ramo = RAMO.HIDRO });
                            if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ERROR) >= 10)
                            {
                                resultado.Mensajes.Add(new MensajePATM { Mensaje = "El numero de errores supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de errores.", Nivel = TIPO_MENSAJE.ERROR });
                                continue;
                            }
                        } while (i + 1 < lineas.Count() && lineas[i + 1] != "");
                        // Skips the blank line that ends a block and the line after it. The outer
                        // condition then decides whether another heading follows.
                        i = i + 2;
                    }
                    while (i + 1 < lineas.Count() && lineas[i + 1] != "");
                }
            }
            if (hayAdv)
            { //Si hay errore
                // Moves i from the end of the error section past the lines that separate it from
                // the warning section. The next i++ lands on the first warning heading.
                i = i + 6;
                do
                {
                    i++;
                    // Stops when the file ends before a warning heading, for example when there
                    // are errors but no warnings.
                    if (lineas.Count <= i) break;
                    var tokensEncabezado = lineas[i].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                    var rto = "Registro: " + tokensEncabezado[tokensEncabezado.Length - 2] + " - ";
                    do
                    {
                        i++;
                        resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.ADVERTENCIA, Mensaje = rto + lineas[i], Ramo = RAMO.HIDRO});
                        // Once 10 warnings are counted, an overflow notice is added and the method
                        // returns. This means at most 10 warning lines plus that notice are
                        // reported.
                        if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ADVERTENCIA) >= 10)
                        {
                            resultado.Mensajes.Add(new MensajePATM { Mensaje = "El numero de advertencias supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de advertencias.", Nivel = TIPO_MENSAJE.ADVERTENCIA }); return;
                        }
                    } while (!(i + 1 >= lineas.Count() || lineas[i + 1] == ""));
                    i = i + 2;
                    if (i + 1 >= lineas.Count())
                    {
                        break;
                    }
                } while (lineas[i + 1] != "");
            }
            else
            {
                if(lineas.Count() >= 20) { 
                i = String.IsNullOrEmpty(lineas[2]) ? 18 : 17;               
                {
                    do
                    {
                        i++;
                        var tokensEncabezado = lineas[i].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                        var rto = "Registro: " + tokensEncabezado[tokensEncabezado.Length - 2] + " - ";
                        do
                        {
                            i++;
                            resultado.Mensajes.Add(new MensajePATM() { Nivel = TIPO_MENSAJE.ADVERTENCIA, Mensaje = rto + lineas[i], Ramo = RAMO.HIDRO });
                            if (resultado.Mensajes.Count(i => i.Nivel == TIPO_MENSAJE.ADVERTENCIA) >= 10)
                            {
                                resultado.Mensajes.Add(new MensajePATM { Mensaje = "El numero de advertencias supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de advertencias.", Nivel = TIPO_MENSAJE.ADVERTENCIA });
                                return;
                            }
                        } while (i + 1<lineas.Count() && lineas[i + 1] != "");
                        i = i + 2;
                    }
                    while (i + 1 < lineas.Count() && lineas[i + 1] != "");
                }
                }
            }
        }
        /// <summary>
        /// Fills ValorAsegurable, ValorAsegurado and ValorRetenido from the first, second and third
        /// TBValores elements of the TecnicasHidro file.
        /// </summary>
        private void Resultados_Tecnicos(ArchivosResultados archivos, ref Resultado resultado)
        {
            XmlDocument xDocTecnicos = new XmlDocument();
            xDocTecnicos.Load(archivos.TecnicasHidro);
            // The child element name depends on the path. A path containing "Values" (Values.xml)
            // uses Value; any other path, such as Valores.xml, uses Valor.
            if (archivos.TecnicasHidro.Contains("Values"))
            {//EN
                resultado.HIDRO.ValorAsegurable = Convert.ToDouble(QuitaMoneda(xDocTecnicos.SelectSingleNode("//TBValores[position()=1]/Value").InnerText));
                resultado.HIDRO.ValorAsegurado = Convert.ToDouble(QuitaMoneda(xDocTecnicos.SelectSingleNode("//TBValores[position()=2]/Value").InnerText));
                resultado.HIDRO.ValorRetenido = Convert.ToDouble(QuitaMoneda(xDocTecnicos.SelectSingleNode("//TBValores[position()=3]/Value").InnerText));
            }
            else
            {//ES
                resultado.HIDRO.ValorAsegurable = Convert.ToDouble(QuitaMoneda(xDocTecnicos.SelectSingleNode("//TBValores[position()=1]/Valor").InnerText));
                resultado.HIDRO.ValorAsegurado = Convert.ToDouble(QuitaMoneda(xDocTecnicos.SelectSingleNode("//TBValores[position()=2]/Valor").InnerText));
                resultado.HIDRO.ValorRetenido = Convert.ToDouble(QuitaMoneda(xDocTecnicos.SelectSingleNode("//TBValores[position()=3]/Valor").InnerText));
            }
        }
        /// <summary>
        /// Reads the results XML by node position, not by node name. It first tries the Valor nodes
        /// and uses the Value nodes only when there are none.
        /// </summary>
        private void Resultados_(ArchivosResultados archivos, ref Resultado resultado)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(archivos.ResultadosHidro);

            var xNodoResultados = xDoc.SelectNodes("//Valor");

            if (xNodoResultados.Count == 0)
            {
                xNodoResultados = xDoc.SelectNodes("//Value");
            }

            // Node 0 is Prima_Total and node 1 is Prima_Retenida, so at least two nodes are
            // needed. Node 2 is not read.
            resultado.HIDRO.Prima_Total = Convert.ToDouble(QuitaMoneda(xNodoResultados[0].InnerXml));
            resultado.HIDRO.Prima_Retenida = Convert.ToDouble(QuitaMoneda(xNodoResultados[1].InnerXml));
            
            // Prima_GroundUp comes from node 3, which needs at least four nodes. Otherwise it
            // keeps the default value of the new ResultadoEvaluacion.
            if (xNodoResultados.Count > 3)
            {
                resultado.HIDRO.Prima_GroundUp = Convert.ToDouble(QuitaMoneda(xNodoResultados[3].InnerXml));
            }
            
            // Overwrites the FechaFinalizacion set by ValidaArchivosResultados with the creation
            // time of this same file.
            FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
        }
        /// <summary>
        /// Builds HIDRO.Periodos from the PML elements. Each one must have Tr, Total and Retained
        /// children, or SelectSingleNode returns null and the read throws.
        /// </summary>
        private void PML_(ArchivosResultados archivos, ref Resultado resultado)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(archivos.PMLHidro);

            resultado.HIDRO.Periodos = new List<NorroRo.Common.Evaluacion.Periodo>();
            int numero_periodos = 0;
            XmlNodeList node = xDoc.SelectNodes("//PML");
            foreach (XmlNode periodo in node)
            {
                var nuevoPeriodo = new NorroRo.Common.Evaluacion.Periodo();
                // Numero counts only the periods that are kept. For example, rows with Tr 0, 100
                // and 1500 give Tr 100 with Numero 0 and Tr 1500 with Numero 1.
                nuevoPeriodo.Numero = numero_periodos;
                nuevoPeriodo.Anio = Convert.ToInt32(periodo.SelectSingleNode("./Tr").InnerText);
                nuevoPeriodo.Total = Convert.ToDouble(periodo.SelectSingleNode("./Total").InnerText);
                nuevoPeriodo.Retenido = Convert.ToDouble(periodo.SelectSingleNode("./Retained").InnerText);
                if (nuevoPeriodo.Anio != 0)
                {
                    resultado.HIDRO.Periodos.Add(nuevoPeriodo);
                    numero_periodos++;
                }
            }
            // PML_Total and PML_Retenido come only from the period whose Anio is 1500. Without
            // one, both keep their defaults.
            var periodo1500 = resultado.HIDRO.Periodos.FirstOrDefault(x => x.Anio == 1500);
            if (periodo1500 != null)
            {
                resultado.HIDRO.PML_Total = periodo1500.Total;
                resultado.HIDRO.PML_Retenido = periodo1500.Retenido;
            }
            
            
        }

        /// <summary>
        /// Checks only the Spanish names. The ramo argument does not change which paths are set.
        /// </summary>
        public override ArchivosResultados ValidaArchivosResultadosEscenario(RAMO ramo)
        {
            ArchivosResultados archivos = new ArchivosResultados();
            if (File.Exists(Path.Combine(this.DirResultados, "Valores.xml")))
            {
                archivos.ResultadosEscenario = Path.Combine(this.DirResultados, "Valores.xml");
            }

            if (File.Exists(Path.Combine(this.DirResultados, "Resultados por ubicación.res")))
            {
                archivos.Ubicacion = Path.Combine(this.DirResultados, "Resultados por ubicación.res");
            }
           
            return archivos;
        }
        /// <summary>
        /// Gives the same message parsing as the error-file path, using
        /// archivos.AdvertenciasErrores.
        /// </summary>
        public override void Notificaciones(ArchivosResultados archivos, ref Resultado resultado)
        {
            this.Notificaciones_Advertencias_Errores(archivos, ref resultado);
        }
        /// <summary>
        /// Does nothing. Messages are filled by Notificaciones and RecuperaResultados instead.
        /// </summary>
        public override void Advertencias_Errores(ArchivosResultados archivos, ref Resultado resultado)
        {
            return;
        }
        /// <summary>
        /// Leaves resultado unchanged.
        /// </summary>
        public override void RecuperaResultadosEscenario(ArchivosResultados archivos, ref Resultado resultado)
        {            
        }

        /// <summary>
        /// Adds up four columns across every record of the location file and stores the totals as
        /// strings in resultado.ESCENARIO.
        /// </summary>
        public override void ResultadosPerdidasUbicacion(ArchivosResultados archivos, IResultados resultados, RAMO ramo, ref Resultado resultado)
        {
            // The first 10 tokens are skipped. Each record after them is taken as exactly 10
            // tokens, so a 30-token file gives records starting at tokens 10 and 20.
            int inicioBloque = 10;
            try
            {
                double va = 0;
                double vr = 0;
                double pt = 0;
                double pr = 0;

                if (!String.IsNullOrEmpty(archivos.Ubicacion))
                {
                    // Splitting with a null separator breaks the text on any whitespace and drops
                    // empty entries. A field that contains a space would move every later offset.
                    string[] txt = File.ReadAllText(archivos.Ubicacion).Split((string[])null, StringSplitOptions.RemoveEmptyEntries);                    
                    for (;inicioBloque < txt.Length; inicioBloque += 10)
                    {                       
                        // Offsets 3, 4, 5 and 7 of each record go into va, vr, pt and pr. "$" is
                        // removed first, and a value that parses as NaN adds 0.
                        va += double.IsNaN(Convert.ToDouble(txt[inicioBloque + 3].Replace("$", ""))) ? 0 : Convert.ToDouble(txt[inicioBloque + 3].Replace("$", ""));
                        vr += double.IsNaN(Convert.ToDouble(txt[inicioBloque + 4].Replace("$", ""))) ? 0 : Convert.ToDouble(txt[inicioBloque + 4].Replace("$", ""));
                        pt += double.IsNaN(Convert.ToDouble(txt[inicioBloque + 5].Replace("$", ""))) ? 0 : Convert.ToDouble(txt[inicioBloque + 5].Replace("$", ""));
                        pr += double.IsNaN(Convert.ToDouble(txt[inicioBloque + 7].Replace("$", ""))) ? 0 : Convert.ToDouble(txt[inicioBloque + 7].Replace("$", ""));
                    }
                    // This runs only after every record has parsed. An exception anywhere, for
                    // example a short last record, skips it and leaves ESCENARIO as it was.
                    resultado.ESCENARIO = new ResultadoEscenario()
                    {
                        ValorAsegurable = va.ToString(),
                        PerdidaRetenida = pr.ToString(),
                        PerdidaTotal = pt.ToString(),
                        ValorRetenido = vr.ToString()
                    };
                    if (File.Exists(archivos.Ubicacion))
                    {
                        FechaFinalizacion = File.GetCreationTime(archivos.Ubicacion);
                    }
                }
            }
            catch (Exception ex)
            {
                // Every exception is caught and logged with the method name, so callers never see
                // a failure here.
                logger.LogError(ex, nameof(ResultadosPerdidasUbicacion));
            }
        }

        /// <summary>
        /// Leaves resultado unchanged.
        /// </summary>
        public override void ResultadosZonasAgrupacion(ArchivosResultados archivos, ref Resultado resultado)
        {
        }
    }
}
