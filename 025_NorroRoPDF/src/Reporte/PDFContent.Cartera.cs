/*
 * Builds the iTextSharp paragraphs and tables for the portfolio section of a risk report: the
 * authorship block, narrative paragraphs, figure captions and the table of records that were not
 * evaluated. Most getters fill a template string that holds one ? mark per value and pass it to
 * BuildString with a list of styled chunks, one per mark and in the same order. Values come from
 * dinamicText, and the shared counters indice_figura and indice_tabla number the figures and
 * tables. Reading a caption getter advances its counter, while some paragraphs only read a counter
 * to cite the next number, so the order in which the report reads these properties decides which
 * numbers appear.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;
using System;
using System.Collections.Generic;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        /// <summary>
        /// Centered authorship block for the cover. It nests one Paragraph per line inside an outer
        /// Paragraph, so the caller adds it to the document as a single element.
        /// </summary>
        public Paragraph Elaborado_Por
        {
            get
            {
                Paragraph p = new Paragraph();
                p.Add(new Paragraph("Elaborado por:", PortadaFont14) { Alignment = Element.ALIGN_CENTER, SpacingBefore = 10 });
                // An empty line in the same font, whose SpacingAfter of 10 puts a gap between the
                // label and the name lines below.
                p.Add(new Paragraph("", PortadaFont14) { Alignment = Element.ALIGN_CENTER, SpacingAfter = 10 });
                p.Add(new Paragraph("Riesgos Consultores", PortadaFont14BoldItalic) { Alignment = Element.ALIGN_CENTER });
                // Second name line. It comes from reporteText rather than a literal, so it is the
                // only line in the block that changes between reports.
                p.Add(new Paragraph(reporteText.WELTEZO, PortadaFont14BoldItalic) { Alignment = Element.ALIGN_CENTER });
                p.Add(new Paragraph("Calle Ejemplo No 100", PortadaFont12Italic) { Alignment = Element.ALIGN_CENTER });
                p.Add(new Paragraph("Colonia Ejemplo, 00000 Ciudad Ejemplo", PortadaFont12Italic) { Alignment = Element.ALIGN_CENTER });
                p.Add(new Paragraph("Tel./Fax: 555-0100", PortadaFont12Italic) { Alignment = Element.ALIGN_CENTER });
                // The web line is a Chunk with an anchor inside a Paragraph, so the text is a
                // clickable link in the PDF and not just underlined text.
                p.Add(new Paragraph(new Chunk("www.consultora.example", PortadaFont12Underline).SetAnchor("https://consultora.example/")) { Alignment = Element.ALIGN_CENTER });
                // Centers the outer paragraph too. Each inner line also sets its own alignment.
                p.Alignment = Element.ALIGN_CENTER;
                return p;
            }
        }

        /// <summary>
        /// Opening paragraph for the seismic study. Company and portfolio names are filled into the
        /// two ? marks and shown in red.
        /// </summary>
        public Paragraph Parrafo_1
        {
            get
            {
                // The first ? takes the company name and the second takes the portfolio name, in
                // the order the chunks are added below.
                string parrafo = "? solicitó a Riesgos Consultores realizar la evaluación del riesgo por amenaza sísmica de su cartera de inmuebles ?, teniendo como finalidad la obtención de estimadores de pérdida: Pérdida Máxima Probable (PML, por sus siglas en inglés) y Pérdida Anual Esperada (AAL, por sus siglas en inglés) o prima.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font10Red));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font10Red));

                // BuildString merges the template with the chunk list. The chunk count has to
                // match the number of ? marks for every value to land in the right place.
                Paragraph texto = BuildString(parrafo, Font10, cartera);
                // SetLeading(fixed, multiplied) gives a line height of fixed plus multiplied times
                // the font size. With the 10‑point body font that is 1 + 1×10 = 11 points.
                texto.SetLeading(1, 1);

                return texto;
            }
        }
        /// <summary>
        /// Same paragraph as Parrafo_1 with the hazard worded as hydrometeorological instead of
        /// seismic. The chunks and fonts are identical.
        /// </summary>
        public Paragraph Parrafo_1H
        {
            get
            {
                string parrafo = "? solicitó a Riesgos Consultores realizar la evaluación del riesgo por fenómenos hidrometeorológicos de su cartera de inmuebles ?, teniendo como finalidad la obtención de estimadores de pérdida: Pérdida Máxima Probable (PML, por sus siglas en inglés) y Pérdida Anual Esperada (AAL, por sus siglas en inglés) o prima.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font10Red));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font10Red));

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }
        /// <summary>
        /// Summary of the portfolio size and sums, with seven values in bold red except the fixed
        /// word chunks.
        /// </summary>
        public Paragraph Parrafo_2
        {
            get
            {
                // Marks in order: record count, record word, total insurable sum, insured part,
                // retention value, percent word, retained amount.
                string parrafo = "La cartera consta de ? ?, cuya suma asegurable total ascendió a ?, de los cuales ? corresponden a la parte asegurada, mientras que su retención fue del ? ?, equivale a ?.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk(dinamicText.Registros_Valuables, Font10BoldRed));
                // The word after the count comes from the Registros_Evaluables member instead of a
                // literal, so it fills the second ? of "consta de ? ?".
                cartera.Add(Registros_Evaluables);

                cartera.Add(new Chunk(dinamicText.Suma_Asegurada_Total, Font10BoldRed));

                cartera.Add(new Chunk(dinamicText.Suma_Asegurada, Font10BoldRed));

                cartera.Add(new Chunk(dinamicText.Retencion, Font10BoldRed));
                // Por_Ciento follows the retention value so the text reads "del <value> <percent
                // word>".
                cartera.Add(Por_Ciento);
                cartera.Add(new Chunk(dinamicText.Suma_Retencion, Font10BoldRed));

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }
        /// <summary>
        /// Error-count sentence. It picks plural or singular wording and the matching noun chunk
        /// from the parsed Total_Errores.
        /// </summary>
        public Paragraph Parrafo_3
        {
            get
            {
                string parrafo = "";
                // Total_Errores is a string and goes through int.Parse. Any count of 1 or less
                // takes the singular template, for example "1" gives "fue reportado" and Error.
                if (int.Parse(dinamicText.Errores.Total_Errores) > 1)
                    parrafo = "En total ? ? fueron reportados por el sistema al momento de realizar la evaluación, los errores reportados fueron principalmente por problemas en su georreferenciación y/o al instanciar la clase de vulnerabilidad Riesgos Consultores, indicadas en la tabla de datos generales que no cuentan con registros en la tabla de incisos para evaluar.";
                else
                    parrafo = "En total ? ? fue reportado por el sistema al momento de realizar la evaluación, el error reportado corresponde a problemas en su georreferenciación y/o al instanciar la clase de vulnerabilidad Riesgos Consultores, indicadas en la tabla de datos generales que no cuentan con registros en la tabla de incisos para evaluar.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk(dinamicText.Errores.Total_Errores, Font10BoldRed));
                // Uses the same test as the template choice so the noun chunk agrees with the
                // verb. For "3" the text reads "3 <Errores> fueron reportados".
                if (int.Parse(dinamicText.Errores.Total_Errores) > 1)
                    cartera.Add(Errores);
                else
                    cartera.Add(Error);

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Short error sentence with three outcomes: plural for more than one, singular for exactly
        /// one, and the "Ningún ?" form when Errores is null or the count is not 1 or more.
        /// </summary>
        public Paragraph Parrafo_3_NOERRORES
        {
            get
            {
                string parrafo = "";
                // Each condition checks Errores for null before parsing, so a report with no error
                // data falls through to the "Ningún" template without touching Total_Errores.
                if (dinamicText.Errores != null && int.Parse(dinamicText.Errores.Total_Errores) > 1)
                    parrafo = "En total ? ? fueron reportados por el sistema al momento de realizar la evaluación.";
                else if (dinamicText.Errores != null && int.Parse(dinamicText.Errores.Total_Errores) == 1)
                    parrafo = "En total ? ? fue reportado por el sistema al momento de realizar la evaluación.";
                else
                    parrafo = "Ningún ? fue reportado por el sistema al momento de realizar la evaluación.";

                List<Chunk> cartera = new List<Chunk>();
                // The "Ningún ?" template has one mark, so this branch adds only the noun. The
                // other two templates have two marks and get count plus noun.
                if (dinamicText.Errores == null || int.Parse(dinamicText.Errores.Total_Errores) == 0)
                {
                    cartera.Add(Error);
                }
                else
                {
                    // Reached only when Errores is not null and the count is not zero. A count of
                    // 1 takes Error, and 2 or more takes Errores.
                    cartera.Add(new Chunk(dinamicText.Errores.Total_Errores, Font10BoldRed));
                    if (dinamicText.Errores != null && int.Parse(dinamicText.Errores.Total_Errores) > 1)
                        cartera.Add(Errores);
                    else
                        cartera.Add(Error);
                }

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Expected annual loss paragraph: total premium and its per‑thousand rate, then the
        /// retained premium and its rate.
        /// </summary>
        public Paragraph Parrafo_4
        {
            get
            {
                // Six marks, filled as premium, rate and per‑thousand word, first for the whole
                // portfolio and then for the retained part.
                string parrafo = "En cuanto a los resultados en Pérdida Anual Esperada, para la cartera se obtuvo como prima total ? que representa el ? ?, mientras que en la parte retenida se reportan ? equivalente al ? ?.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk(dinamicText.Total_Prima, Font10BoldRed));
                cartera.Add(new Chunk(dinamicText.Millar_Total_Prima, Font10BoldRed));
                // Al_Millar is added once after each rate so both rates read as "<rate>
                // <per‑thousand word>".
                cartera.Add(Al_Millar);

                cartera.Add(new Chunk(dinamicText.Retenida_Prima, Font10BoldRed));
                cartera.Add(new Chunk(dinamicText.Millar_Retenida_Prima, Font10BoldRed));
                cartera.Add(Al_Millar);

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Seismic scope paragraph naming company, portfolio and cutoff date. Unlike Parrafo_1, the
        /// company name uses plain Font10 rather than red.
        /// </summary>
        public Paragraph Parrafo_5
        {
            get
            {
                string parrafo = "? solicitó a Riesgos Consultores llevar a cabo el cálculo del riesgo por amenaza sísmica de su cartera de inmuebles ? con fecha de corte al ?, teniendo como finalidad la estimación del PML y la prima pura de riesgo ante la probable ocurrencia de dichos fenómenos.";
                List<Chunk> cartera = new List<Chunk>();

                // The three chunks fill the ? marks in template order: company, portfolio, cutoff
                // date.
                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font10));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font10Red));
                cartera.Add(new Chunk(dinamicText.Fecha_Corte, Font10BoldRed));

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }
        /// <summary>
        /// Hydrometeorological twin of Parrafo_5, with the same chunks and fonts and only the
        /// hazard wording changed.
        /// </summary>
        public Paragraph Parrafo_5H
        {
            get
            {
                string parrafo = "? solicitó a Riesgos Consultores llevar a cabo el cálculo del riesgo por fenómenos hidrometeorológicos de su cartera de inmuebles ? con fecha de corte al ?, teniendo como finalidad la estimación del PML y la prima pura de riesgo ante la probable ocurrencia de dichos fenómenos.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font10));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font10Red));
                cartera.Add(new Chunk(dinamicText.Fecha_Corte, Font10BoldRed));

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Data‑requirements paragraph with a single value. It uses string interpolation instead of
        /// BuildString, so the company name carries no separate styling.
        /// </summary>
        public Paragraph Parrafo_6
        {
            get
            {
                string parrafo = $"La evaluación fue realizada con la cartera de inmuebles proporcionada por {dinamicText.Nombre_Empresa} y que contienen los requisitos mínimos (uso, ubicación por medio del código postal, sumas asegurables, y esquema financiero) para llevar a cabo el cálculo del riesgo.";

                Paragraph texto = new Paragraph(parrafo, Font10);
                texto.SetLeading(1, 1);
                // Justification is set here because this paragraph is built directly and not
                // through BuildString.
                texto.Alignment = Element.ALIGN_JUSTIFIED;

                return texto;
            }
        }

        /// <summary>
        /// Paragraph that describes the spatial spread of the records and cites the figure number
        /// that the next figure caption will print.
        /// </summary>
        public Paragraph Parrafo_7
        {
            get
            {
                // indice_figura is only read here and not incremented. If it is 2, the text says
                // "Figura 2", and PieImagen_1 read afterwards prints "Figura 2" and moves the
                // counter to 3.
                string parrafo = "Los ? de la base de datos de la cartera ? de ? está distribuida en todo el país. En la Figura " + indice_figura.ToString() + " se muestra la distribución espacial de la cartera evaluada.";
                List<Chunk> cartera = new List<Chunk>();

                // Count and the word "registros" are joined in one chunk, so the first ? gets both
                // in bold red.
                cartera.Add(new Chunk($"{dinamicText.Registros_Valuables} registros", Font10BoldRed));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font10Red));
                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font10));

                Paragraph texto = BuildString(parrafo, Font10, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Caption for the spatial distribution map. Every read advances the shared figure counter.
        /// </summary>
        public Paragraph PieImagen_1
        {
            get
            {
                string parrafo = "? Distribución espacial de los registros contenidos en la cartera, pertenecientes a ? ? (corte ?)";
                List<Chunk> cartera = new List<Chunk>();

                // Post‑increment: the caption shows the current number and the counter moves on by
                // one. Reading the property twice would number two captions.
                cartera.Add(new Chunk($"Figura {indice_figura++}", Font9Bold));
                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font9));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font9Red));
                cartera.Add(new Chunk(dinamicText.Fecha_Corte, Font9Red));

                Paragraph texto = BuildString(parrafo, Font9, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Caption for the state distribution of the retained sum. Reading it advances
        /// indice_figura by one.
        /// </summary>
        public Paragraph PieImagen_2
        {
            get
            {
                string parrafo = "? Distribución estatal de la suma retenida de la cartera ?";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk($"Figura {indice_figura++}", Font9Bold));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font9Red));

                Paragraph texto = BuildString(parrafo, Font9, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Caption for the total and retained PML curves. It has no data values, only the figure
        /// number.
        /// </summary>
        public Paragraph PieImagen_3
        {
            get
            {
                string parrafo = "? Curvas de PML Total y Retenido de la cartera";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk($"Figura {indice_figura++}", Font9Bold));

                Paragraph texto = BuildString(parrafo, Font9, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Caption for the percentage PML curves. Like the other captions it consumes one figure
        /// number on each read.
        /// </summary>
        public Paragraph PieImagen_4
        {
            get
            {
                string parrafo = "? Curvas de porcentaje de PML Total y Retenido de la cartera";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk($"Figura {indice_figura++}", Font9Bold));

                Paragraph texto = BuildString(parrafo, Font9, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }
        
        /// <summary>
        /// Caption for the retained premium map. Reading it takes the next figure number.
        /// </summary>
        public Paragraph PieImagen_5
        {
            get
            {
                string parrafo = "? Distribución espacial de la prima retenida de la cartera.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk($"Figura {indice_figura++}", Font9Bold));

                Paragraph texto = BuildString(parrafo, Font9, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }
        
        /// <summary>
        /// Caption for the seismic scenario map, filled with figure number, magnitude and location
        /// from Escenario_SISMO.
        /// </summary>
        public Paragraph PieImagen_6_Sismo
        {
            get
            {
                string parrafo = "? Intensidades del sismo de Magnitud ? cerca de ?";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk($"Figura {indice_figura++}", Font9Bold));
                // Magnitude and location are inserted as strings without formatting, so they print
                // exactly as held in Escenario_SISMO.
                cartera.Add(new Chunk(dinamicText.Escenario_SISMO.Magnitud, Font9));
                cartera.Add(new Chunk(dinamicText.Escenario_SISMO.Localidad, Font9));

                Paragraph texto = BuildString(parrafo, Font9, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Caption for the state‑level retained loss chart. Reading it advances indice_figura.
        /// </summary>
        public Paragraph PieImagen_7_Sismo
        {
            get
            {
                string parrafo = "? Distribución de pérdida retenida a nivel estatal";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk($"Figura {indice_figura++}", Font9Bold));

                Paragraph texto = BuildString(parrafo, Font9, cartera);
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Builds the unevaluated‑records section as one Paragraph: an intro sentence, a
        /// three‑column summary table and a four‑column table of error types, each table with its
        /// own numbered caption.
        /// </summary>
        public Paragraph Parrafo_8
        {
            get
            {
                // The sentence cites indice_tabla and indice_tabla + 1 before either is consumed.
                // With the counter at 3 it says "Tabla 3 y Tabla 4", the two captions below print
                // 3 and 4, and the counter ends at 5.
                string parrafo = "En total fueron ? ? sin evaluar por el sistema, cuya suma asegurable total ascendió a ?. En la Tabla " + indice_tabla.ToString() + " y Tabla " + (indice_tabla + 1).ToString() + ", se presenta información a detalle.";
                List<Chunk> cartera = new List<Chunk>();

                cartera.Add(new Chunk(dinamicText.Errores.Total_Errores, Font9BoldRed));
                // Chooses the plural or singular record word from the parsed count, matching the
                // rule used in Parrafo_3.
                cartera.Add((int.Parse(dinamicText.Errores.Total_Errores) > 1) ? Registros : Registro);
                cartera.Add(new Chunk(dinamicText.Errores.SumaAsegurableDetalle, Font9BoldRed));

                // Everything that follows is appended to this paragraph, so the caller receives
                // the text and both tables together.
                Paragraph texto = BuildString(parrafo, Font9, cartera);

                //Tabla de Resumen
                PdfPTable tableResumen = new PdfPTable(3);

                // Single‑space paragraphs in the red 10‑point font act as vertical spacers between
                // the sentence and the tables.
                texto.Add(new Paragraph(" ", Font10Red));

                parrafo = "? Registros no evaluados de ? ?";
                cartera = new List<Chunk>();

                // First table caption. It consumes the table number the sentence cited first.
                cartera.Add(new Chunk($"Tabla {indice_tabla++}.", Font9Bold));
                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font9));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font9Red));

                Paragraph texto2 = BuildString(parrafo, Font9, cartera);

                texto.Add(new Paragraph(" ", Font10Red));

                // Caption cell spans all three columns with no border, so it reads as a title
                // inside the table.
                PdfPCell cell = new PdfPCell(texto2)
                {
                    Padding = 3f,
                    Colspan = 3,
                    Border = Rectangle.NO_BORDER,
                    HorizontalAlignment = Element.ALIGN_CENTER
                };
                tableResumen.AddCell(cell);

                // Header cells share a 1‑point top rule. Outer left and right widths are zeroed so
                // the table has open sides and only horizontal rules frame it.
                PdfPCell cellHeaderCartera = new PdfPCell(new Phrase("Cartera", Font9Bold)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellHeaderCartera.BorderWidthTop = 1;
                cellHeaderCartera.BorderWidthLeft = 0;
                cell = cellHeaderCartera;

                PdfPCell cellHeaderRegistros = new PdfPCell(new Phrase("Registros", Font9Bold)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellHeaderRegistros.BorderWidthTop = 1;
                cellHeaderRegistros.BorderWidthRight = 0;
                // This variable is another reference to the same cell object, so the cell added
                // below is cellHeaderRegistros with its borders as set.
                PdfPCell cellHeaderRegistrosSumaAsegurable = cellHeaderRegistros;
                PdfPCell cellHeaderSumaAsegurable = new PdfPCell(new Phrase("Suma Asegurable", Font9Bold)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellHeaderSumaAsegurable.BorderWidthTop = 1;
                cellHeaderSumaAsegurable.BorderWidthRight = 0;
                cellHeaderSumaAsegurable.BorderWidthLeft = 0;
                PdfPCell cellHeaderSumaAsegurable2 = cellHeaderSumaAsegurable;

                tableResumen.AddCell(cellHeaderCartera);
                tableResumen.AddCell(cellHeaderRegistrosSumaAsegurable);
                tableResumen.AddCell(cellHeaderSumaAsegurable2);

                // Body row: portfolio name, error count and the unevaluated insurable sum. Bottom
                // borders are zeroed so only the header and footer rules show.
                PdfPCell cellBodyCartera = new PdfPCell(new Phrase(dinamicText.Nombre_Cartera, Font9)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellBodyCartera.BorderWidthLeft = 0;
                cellBodyCartera.BorderWidthBottom = 0;
                cell = cellBodyCartera;
                PdfPCell cellBodyRegistros = new PdfPCell(new Phrase(dinamicText.Errores.Total_Errores, Font9)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellBodyRegistros.BorderWidthRight = 0;
                cellBodyRegistros.BorderWidthBottom = 0;
                // Sum value in red, taken from Errores.SumaAsegurable rather than from the
                // SumaAsegurableDetalle used in the sentence.
                PdfPCell cellBodySumaAsegurable = new PdfPCell(new Phrase(dinamicText.Errores.SumaAsegurable, Font9Red)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellBodySumaAsegurable.BorderWidthRight = 0;
                cellBodySumaAsegurable.BorderWidthLeft = 0;
                cellBodySumaAsegurable.BorderWidthBottom = 0;
                PdfPCell cellBodySumaAsegurable2 = cellBodySumaAsegurable;

                tableResumen.AddCell(cellBodyCartera);
                tableResumen.AddCell(cellBodyRegistros);
                tableResumen.AddCell(cellBodySumaAsegurable2);

                // Footer row with a 1‑point bottom rule to close the table. It repeats the body
                // count and sum in bold.
                PdfPCell cellFooterTotal = new PdfPCell(new Phrase("Total", Font9Bold)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellFooterTotal.BorderWidthBottom = 1;
                cellFooterTotal.BorderWidthLeft = 0;
                cellFooterTotal.BorderWidthTop = 0;
                cell = cellFooterTotal;
                PdfPCell cellFooterTotalRegistros = new PdfPCell(new Phrase(dinamicText.Errores.Total_Errores, Font9BoldRed)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellFooterTotalRegistros.BorderWidthBottom = 1;
                cellFooterTotalRegistros.BorderWidthTop = 0;
                cellFooterTotalRegistros.BorderWidthRight = 0;
                PdfPCell cellFooterTotalRegistrosSumaAsegurable = cellFooterTotalRegistros;
                PdfPCell cellFooterTotalSumaAsegurable = new PdfPCell(new Phrase(dinamicText.Errores.SumaAsegurable, Font9BoldRed)) { HorizontalAlignment = Element.ALIGN_CENTER, Padding = 3f };
                cellFooterTotalSumaAsegurable.BorderWidthBottom = 1;
                cellFooterTotalSumaAsegurable.BorderWidthRight = 0;
                cellFooterTotalSumaAsegurable.BorderWidthLeft = 0;
                cellFooterTotalSumaAsegurable.BorderWidthTop = 0;
                PdfPCell cellFooterTotalSumaAsegurable2 = cellFooterTotalSumaAsegurable;

                // Cells are added left to right, so three AddCell calls fill exactly one row of
                // the three‑column table.
                tableResumen.AddCell(cellFooterTotal);
                tableResumen.AddCell(cellFooterTotalRegistrosSumaAsegurable);
                tableResumen.AddCell(cellFooterTotalSumaAsegurable2);

                // After the summary table, three spacer lines separate it from the error‑type
                // table.
                texto.Add(tableResumen);
                texto.Add(new Paragraph(" ", Font10Red));

                //Tabla de errores
                texto.Add(new Paragraph(" ", Font10Red));
                texto.Add(new Paragraph(" ", Font10Red));

                // Four columns at full page width. Each row uses a label cell spanning three
                // columns and a count cell spanning one, so the label gets three quarters of the
                // width.
                PdfPTable table = new PdfPTable(4)
                {
                    WidthPercentage = 100f
                };

                parrafo = "? Registros no evaluados de ? ?";
                cartera = new List<Chunk>();

                // Second caption with the same wording. It uses the following table number and
                // advances the counter again.
                cartera.Add(new Chunk($"Tabla {indice_tabla++}.", Font9Bold));
                cartera.Add(new Chunk(dinamicText.Nombre_Empresa, Font9));
                cartera.Add(new Chunk(dinamicText.Nombre_Cartera, Font9Red));

                texto2 = BuildString(parrafo, Font9, cartera);

                // Caption spans all four columns without a border, like the summary table caption.
                PdfPCell cellCaption = new PdfPCell(texto2)
                {
                    Padding = 3f,
                    Colspan = 4,
                    Border = Rectangle.NO_BORDER,
                    HorizontalAlignment = Element.ALIGN_CENTER
                };
                table.AddCell(cellCaption);

                // Header row: the error type label spans three columns and the count header one,
                // both with a top rule.
                PdfPCell tableHeaderDireccion = new PdfPCell(new Phrase("Tipo de Error", Font7Bold))
                {
                    Colspan = 3,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    Padding = 3f,
                    BorderWidthLeft = 0,
                    BorderWidthTop = 1
                };
                cell = tableHeaderDireccion;
                PdfPCell tableHeaderCoincidencias = new PdfPCell(new Phrase("No. Registros", Font7Bold))
                {
                    Colspan = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    Padding = 3f,
                    BorderWidthRight = 0,
                    BorderWidthTop = 1
                };

                table.AddCell(cell);
                table.AddCell(tableHeaderCoincidencias);

                // One row per DetalleErrores entry. If the list is empty, the table holds only the
                // caption, header and total rows.
                for (int i = 0; i < dinamicText.Errores.DetalleErrores.Count; i++)
                {
                    // Error type text is justified inside its wide cell. Top and bottom borders
                    // are zeroed so rows run together without rules.
                    PdfPCell tableBodyDireccion = new PdfPCell(new Phrase(dinamicText.Errores.DetalleErrores[i].Tipo_Error, Font7))
                    {
                        HorizontalAlignment = Element.ALIGN_JUSTIFIED,
                        Colspan = 3,
                        Padding = 3f,
                        BorderWidthTop = 0,
                        BorderWidthBottom = 0,
                        BorderWidthLeft = 0
                    };
                    cell = tableBodyDireccion;
                    // Per‑type count in red, centered in the narrow column.
                    PdfPCell tableBodyCoincidencias = new PdfPCell(new Phrase(dinamicText.Errores.DetalleErrores[i].Total_Error, Font7Red))
                    {
                        HorizontalAlignment = Element.ALIGN_CENTER,
                        Colspan = 1,
                        Padding = 3f,
                        BorderWidthTop = 0,
                        BorderWidthBottom = 0,
                        BorderWidthRight = 0
                    };

                    table.AddCell(cell);
                    table.AddCell(tableBodyCoincidencias);
                }

                // Footer row with a bottom rule. It shows Total_Errores, not a sum of the per‑type
                // counts.
                PdfPCell tableFooterDireccion = new PdfPCell(new Phrase("Total de errores", Font7Bold))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    Colspan = 3,
                    Padding = 3f,
                    BorderWidthLeft = 0,
                    BorderWidthTop = 0,
                    BorderWidthBottom = 1
                };
                cell = tableFooterDireccion;
                PdfPCell tableFooterCoincidencias = new PdfPCell(new Phrase(dinamicText.Errores.Total_Errores, Font7BoldRed))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    Colspan = 1,
                    Padding = 3f,
                    BorderWidthTop = 0,
                    BorderWidthRight = 0,
                    BorderWidthBottom = 1
                };

                table.AddCell(cell);
                table.AddCell(tableFooterCoincidencias);

                texto.Add(table);
                // Leading is set after all content has been added. The earlier sentence in this
                // method did not get its own call.
                texto.SetLeading(1, 1);

                return texto;
            }
        }

        /// <summary>
        /// Two‑part paragraph: a summary of the sums for the evaluable records, then the state with
        /// the most records and its share of the retained value, citing the next table and figure
        /// numbers.
        /// </summary>
        public Paragraph Parrafo_9
        {
            get
            {
                Paragraph p = new Paragraph();

                // Marks in order: count, record word, total insurable sum, insured part, retained
                // amount, matching the five chunks listed in the initializer.
                string parrafo = "Los ? ?, tienen una suma asegurable de ?, de los cuales ? se consideran como asegurados, en cuanto a la parte retenida se reportan ?.";
                List<Chunk> cartera = new List<Chunk>
            {
                new Chunk(dinamicText.Registros_Valuables, Font10BoldRed),
                Registros,
                new Chunk(dinamicText.Suma_Asegurada_Total, Font10BoldRed),
                new Chunk(dinamicText.Suma_Asegurada, Font10BoldRed),
                new Chunk(dinamicText.Suma_Retencion, Font10BoldRed)
            };

                p.Add(BuildString(parrafo, Font10, cartera));
                // Blank line between the two sentences inside the combined paragraph.
                p.Add(new Paragraph(" ", Font10));

                // Counters are only read here. The table and figure captions read after this
                // paragraph have to consume these numbers for the citations to match.
                parrafo = "La entidad federativa que reportó la mayor cantidad de registros y de suma asegurada, fue ?. Esta entidad, acumula el ? ? del valor total retenido correspondiente a esa cartera. En la tabla " + indice_tabla.ToString() + " y figura " + indice_figura.ToString() + ", se presenta la distribución completa de la cartera.";

                // The share is rounded to two decimals and then formatted with N2, which keeps two
                // decimals and adds group separators in the current culture. For example, 37.456
                // becomes "37.46".
                cartera = new List<Chunk>
            {
                new Chunk(dinamicText.sumasAsegurables.Value_Filtro, Font10BoldRed),
                new Chunk(Math.Round(dinamicText.sumasAsegurables.Porcentaje, 2).ToString("N2"), Font10BoldRed),
                Por_Ciento
            };

                p.Add(BuildString(parrafo, Font10, cartera));
                // Applies 11‑point leading (1 + 1×10) to the outer paragraph after both parts are
                // added.
                p.SetLeading(1, 1);

                return p;
            }
        }
    }
}
