/*
 * Renders an evaluation report into the inherited Documento with iTextSharp tables, paragraphs and
 * anchors. PDF_ReporteEvaluacion is the entry point: it stores the ResultadosGenerales and the
 * evaluation's Recargo in fields, then writes the date and logo header, the reference-data table
 * and the results, in that order. Write_Resultados branches on evaluacion.Ramo. For SISMO or HIDRO
 * it writes one block on the current page: technical tables, the PML period table, an optional
 * expense table and the Version text. For AMBOS it writes two internal links and then puts each
 * block on its own page behind a named anchor those links target. The writers read the two fields
 * instead of taking them as arguments, so each call to the entry point overwrites the state they
 * use.
 */
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Common.ViewsModels;
using iTextSharp.text;
using iTextSharp.text.pdf;
using iTextSharp.text.html;
using System;
using System.Collections.Generic;
using System.Linq;
using NorroRo.Locale;
using Microsoft.Extensions.Logging;
using System.Globalization;

namespace NorroRo.PDF.Actualizado
{
    /// <summary>
    /// Report writer on top of PdfBase, whose Documento, fonts, LOGO and _h it uses. The two fields
    /// below hold the data of the latest PDF_ReporteEvaluacion call.
    /// </summary>
    public class PDF_Plus : PdfBase, IRCloud_PDF
    {
        /// <summary>
        /// Results of the latest call. Write_Resultados reads its custom PML strings (Pml_P, Pml_T,
        /// Pml_R, Pml_G and the same names ending in 2) and its GS and GH expense dictionaries.
        /// </summary>
        ResultadosGenerales resultados_;
        /// <summary>
        /// Surcharge percentage copied from the evaluation. When it is non-zero,
        /// PDF_DetalleCotizacion_SISMOHIDRO adds loaded premium and quota rows; for example, 10
        /// gives a factor of 1.1.
        /// </summary>
        double Recargo;
        /// <summary>
        /// Passes logo, output name, config and orientation straight to PdfBase; no state of this
        /// class is set until PDF_ReporteEvaluacion runs.
        /// </summary>
        public PDF_Plus(ILogger _logger, string logo = null, string name_file = null, PDFConfig customConfig = null, bool landscape = false)
            : base(_logger, logo, name_file, customConfig, landscape)
        {

        }
        /// <summary>
        /// Writes the whole report for one evaluation into Documento, with resultados_ supplying
        /// the custom PML rows and expense tables.
        /// </summary>
        public void PDF_ReporteEvaluacion(ResultadosGenerales resultados_, ResultadosViewModel evaluacion)
        {
            // Both fields must be set before the writers run: Write_Resultados dereferences
            // resultados_ for the Pml strings, and every technical block reads Recargo.
            this.resultados_ = resultados_;
            Recargo = evaluacion.Recargo;
            // The call order is the page order: header with date and logo, reference table, then
            // the results section.
            Write_Titulo_Logotipo(evaluacion);
            Write_Detalle_Evaluacion(evaluacion);
            Write_Resultados(evaluacion);
        }

        /// <summary>
        /// Draws the expense table for one Ramo from a string dictionary of percentages and
        /// amounts.
        /// </summary>
        private void Write_Gastos(Dictionary<string, string> gasto)
        {
            // The test is a string comparison, so only the exact text "0" in either total skips
            // the table; "0.00" still draws it. If any of the fourteen keys read in this method is
            // absent, the indexer throws KeyNotFoundException.
            if (gasto["TotalT"] == "0" || gasto["TotalR"] == "0")
            { }
            else
            {
                // Three columns: row label, total amount, retained amount. The title and spacer
                // rows use Colspan 3 to fill a whole row.
                PdfPTable table = new PdfPTable(3);
                table.WidthPercentage = 100f;

                PdfPCell celda_titulo = new PdfPCell(new Phrase(CultureHelper.GetValue("Gastos"), FormatoTitulo));
                celda_titulo.Colspan = 3;
                celda_titulo.Border = Rectangle.NO_BORDER;
                celda_titulo.HorizontalAlignment = Element.ALIGN_CENTER;
                table.AddCell(celda_titulo);

                // tableEspaciado points to the same table object, so the spacer row is appended
                // directly under the title rather than to a separate table.
                PdfPTable tableEspaciado = table;

                PdfPCell celdaFila_espaciado = new PdfPCell(new Phrase(""));
                celdaFila_espaciado.Colspan = 3;
                celdaFila_espaciado.Border = Rectangle.NO_BORDER;
                // An empty phrase with MinimumHeight 10 and no border leaves a 10-point gap
                // between the title and the headers.
                celdaFila_espaciado.MinimumHeight = 10f;

                tableEspaciado.AddCell(celdaFila_espaciado);

                // Column headers for the rows that follow. Each later row is a label with its
                // percent appended, such as the Comision label, a space and "15%", then the T and
                // R amounts for that key.
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Ambito"), FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PrimaTotal"), FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PrimaRetenida"), FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });

                //Comision
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Comision") + " " + gasto["Comision"] + "%", FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });
                // The …T key feeds the total column and the …R key the retained column, in the
                // same order as the headers above.
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["ComisionT"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["ComisionR"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                //Comision

                //Utilidad
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Utilidad") + " " + gasto["Utilidad"] + "%", FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["UtilidadT"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["UtilidadR"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                //Utilidad

                //Gasto Operacin
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Operacion") + " " + gasto["Operacion"] + "%", FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["OperacionT"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["OperacionR"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                //Gasto Operacion


                //Costo XL
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Costo_XL") + " " + gasto["Costo"] + "%", FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["CostoT"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["CostoR"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                //Costo

                //Total
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Total"), FormatoTitulo)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["TotalT"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["TotalR"], false), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                //Total

                Documento.Add(table);
            }
        }

        /// <summary>
        /// Draws the return-period PML table: one row per period, ordered by year, with the
        /// optional custom period highlighted.
        /// </summary>
        private void Write_PML(List<Periodo> periodos, Periodo custom)
        {
            // The custom period is appended to the caller's own list (evaluacion.PeriodosSismo or
            // PeriodosHidro), not to a copy; only the sorted list below is new.
            if (custom != null)
                periodos.Add(custom);

            // OrderBy is a stable sort, so a custom year equal to an existing one lands after it.
            // Example: periods 100, 250 and 500 plus custom 200 print as 100, 200, 250, 500.
            periodos = periodos.OrderBy(i => i.Anio).ToList();

            #region PERIODO DE RETORNO-PML


            // Four columns: return period, PML total, PML retained, PML ground-up.
            PdfPTable table = new PdfPTable(4);
            table.WidthPercentage = 100f;

            PdfPCell celda_titulo = new PdfPCell(new Phrase(CultureHelper.GetValue("Resultados_PML"), FormatoTitulo));
            celda_titulo.Colspan = 4;
            celda_titulo.Border = Rectangle.NO_BORDER;
            celda_titulo.HorizontalAlignment = Element.ALIGN_CENTER;
            table.AddCell(celda_titulo);

            PdfPTable tableEspaciado = table;

            PdfPCell celdaFila_espaciado = new PdfPCell(new Phrase(""));
            celdaFila_espaciado.Colspan = 4;
            celdaFila_espaciado.Border = Rectangle.NO_BORDER;
            celdaFila_espaciado.MinimumHeight = 10f;

            tableEspaciado.AddCell(celdaFila_espaciado);

            // Header row in FormatoTitTex. The data rows below use FormatoText and are added four
            // cells at a time, so each Periodo fills exactly one row.
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Periodo_Retorno"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Total"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Retenido"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_GroundUp"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

            foreach (Periodo p in periodos)
            {
                // The first cell reads as the year number followed by the localized Anios label.
                var celdaTitulo = new PdfPCell(new Phrase(string.Format("{0} {1}", p.Anio, CultureHelper.GetValue("Anios")), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
                // A row for which Equals with custom is true gets a yellow background, every other
                // row white. The same test is repeated for all four cells so the whole row is
                // tinted; with no custom period, every row is white.
                celdaTitulo.BackgroundColor = custom != null && p.Equals(custom) ? WebColors.GetRgbColor("#FFFF00") : WebColors.GetRgbColor("#FFFFFF");
                table.AddCell(celdaTitulo);

                var celdaTotal = new PdfPCell(new Phrase(CF.GetCurrency(p.Total), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
                celdaTotal.BackgroundColor = custom != null && p.Equals(custom) ? WebColors.GetRgbColor("#FFFF00") : WebColors.GetRgbColor("#FFFFFF");
                table.AddCell(celdaTotal);

                var celdaRetenido = new PdfPCell(new Phrase(CF.GetCurrency(p.Retenido), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
                celdaRetenido.BackgroundColor = custom != null && p.Equals(custom) ? WebColors.GetRgbColor("#FFFF00") : WebColors.GetRgbColor("#FFFFFF");
                table.AddCell(celdaRetenido);

                var celdaGroundUP = new PdfPCell(new Phrase(CF.GetCurrency(p.GroundUp), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
                celdaGroundUP.BackgroundColor = custom != null && p.Equals(custom) ? WebColors.GetRgbColor("#FFFF00") : WebColors.GetRgbColor("#FFFFFF");
                table.AddCell(celdaGroundUP);
            }

            // The table goes into Documento at the current position, directly after whatever the
            // caller wrote last.
            Documento.Add(table);

            #endregion
        }


        /// <summary>
        /// Chooses the results layout by Ramo. A Ramo other than AMBOS, SISMO or HIDRO writes
        /// nothing in this section.
        /// </summary>
        private void Write_Resultados(ResultadosViewModel evaluacion)
        {
            if (evaluacion.Ramo == RAMO.AMBOS)
            {
                Documento.Add(Chunk.Newline);

                // Internal links: Reference "#sismo" and "#hidro" jump to the anchors named sismo
                // and hidro that PDF_DetalleCotizacion_SISMOHIDRO creates only when new_page is
                // true.
                var a = new Anchor(CultureHelper.GetValue("Ir_Sismo"), TituloLink) { Reference = "#sismo" };
                var p7 = new Paragraph();
                p7.Add(a);
                Paragraph enlace = p7;
                enlace.Alignment = Element.ALIGN_CENTER;
                Documento.Add(enlace);

                Documento.Add(Chunk.Newline);

                a = new Anchor(CultureHelper.GetValue("Ir_Hidro"), TituloLink) { Reference = "#hidro" };
                var p1 = new Paragraph();
                p1.Add(a);
                enlace = p1;
                enlace.Alignment = Element.ALIGN_CENTER;
                Documento.Add(enlace);
                // With new_page true, each block starts a fresh page with its own logo header and
                // named anchor, so both links stay together on the first page.
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.SISMO, evaluacion.ResumenResultados.SISMO, evaluacion.TecnicosSismo, true);

                Documento.Add(Chunk.Newline);

                Periodo custom = null;
                // Only the year string decides whether a custom row exists. In this branch and the
                // flood-only one any empty amount falls back to "0", while the other blocks parse
                // the amounts directly and throw on an empty or non-numeric value.
                if (!string.IsNullOrEmpty(resultados_.Pml_P))
                    custom = new Periodo()
                    {
                        Anio = int.Parse(string.IsNullOrEmpty(resultados_.Pml_P) ? "0" : resultados_.Pml_P),
                        Total = double.Parse(string.IsNullOrEmpty(resultados_.Pml_T) ? "0" : resultados_.Pml_T),
                        Retenido = double.Parse(string.IsNullOrEmpty(resultados_.Pml_R) ? "0" : resultados_.Pml_R),
                        GroundUp = double.Parse(string.IsNullOrEmpty(resultados_.Pml_G) ? "0" : resultados_.Pml_G),
                    };

                // The custom SISMO period, if any, is drawn alongside evaluacion.PeriodosSismo.
                // When Pml_P is empty, custom stays null and no row is highlighted.
                Write_PML(evaluacion.PeriodosSismo, custom);
                Documento.Add(Chunk.Newline);

                // The expense table is drawn only when a GS dictionary exists, and Write_Gastos
                // itself still skips it when either total is "0".
                if (resultados_ != null && resultados_.GS != null)
                    Write_Gastos(resultados_.GS);

                // The HIDRO block uses the second set of custom fields (Pml_P2, Pml_T2, Pml_R2,
                // Pml_G2) and the GH dictionary.
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.HIDRO, evaluacion.ResumenResultados.HIDRO, evaluacion.TecnicosHidro, true);
                Documento.Add(Chunk.Newline);

                //Periodos HIDRO 

                custom = null;
                // int.Parse and double.Parse use the current culture, so decimal and group
                // separators in these strings must match it.
                if (!string.IsNullOrEmpty(resultados_.Pml_P2))
                    custom = new Periodo()
                    {
                        Anio = int.Parse(resultados_.Pml_P2),
                        Total = double.Parse(resultados_.Pml_T2),
                        Retenido = double.Parse(resultados_.Pml_R2),
                        GroundUp = double.Parse(resultados_.Pml_G2),
                    };

                // Same table as for SISMO, now over evaluacion.PeriodosHidro. That list also gains
                // the custom period in place.
                Write_PML(evaluacion.PeriodosHidro, custom);

                Documento.Add(Chunk.Newline);

                // The AMBOS layout ends here without printing the Version text that the
                // single-Ramo layouts add.
                if (resultados_ != null && resultados_.GH != null)
                    Write_Gastos(resultados_.GH);
                //Periodos HIDRO
            }
            else if (evaluacion.Ramo == RAMO.SISMO)
            {
                //-------------PML
                Periodo custom = null;
                if (!string.IsNullOrEmpty(resultados_.Pml_P))
                    custom = new Periodo()
                    {
                        Anio = int.Parse(resultados_.Pml_P),
                        Total = double.Parse(resultados_.Pml_T),
                        Retenido = double.Parse(resultados_.Pml_R),
                        GroundUp = double.Parse(resultados_.Pml_G),
                    };
                // With new_page false, the block follows the reference table on the same page,
                // without a second logo or a named anchor.
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.SISMO, evaluacion.ResumenResultados.SISMO, evaluacion.TecnicosSismo, false);
                Documento.Add(Chunk.Newline);
                // A blank line separates the technical tables from the PML table. The expense
                // table gets its own blank line only when it is drawn.
                Write_PML(evaluacion.PeriodosSismo, custom);
                if (resultados_ != null && resultados_.GS != null)
                {
                    Documento.Add(Chunk.Newline);
                    Write_Gastos(resultados_.GS);
                }
                // The Version text is printed only when non-empty, after a blank paragraph that
                // acts as a spacer.
                if (!string.IsNullOrEmpty(evaluacion.ResumenResultados.SISMO.Version))
                {
                    Documento.Add(new Paragraph(" "));
                    Documento.Add(new Paragraph(evaluacion.ResumenResultados.SISMO.Version, FormatoText));
                }
            }
            else if (evaluacion.Ramo == RAMO.HIDRO)
            {
                //-------------PML
                Periodo custom = null;
                if (!string.IsNullOrEmpty(resultados_.Pml_P2))
                    custom = new Periodo()
                    {
                        Anio = int.Parse(resultados_.Pml_P2),
                        Total = double.Parse(string.IsNullOrEmpty(resultados_.Pml_T2) ? "0" : resultados_.Pml_T2),
                        Retenido = double.Parse(string.IsNullOrEmpty(resultados_.Pml_R2) ? "0" : resultados_.Pml_R2),
                        GroundUp = double.Parse(string.IsNullOrEmpty(resultados_.Pml_G2) ? "0" : resultados_.Pml_G2),
                    };

                // HIDRO-only mirror of the SISMO branch, using HIDRO results, TecnicosHidro,
                // PeriodosHidro and GH.
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.HIDRO, evaluacion.ResumenResultados.HIDRO, evaluacion.TecnicosHidro, false);
                Documento.Add(Chunk.Newline);
                Write_PML(evaluacion.PeriodosHidro, custom);
                if (resultados_ != null && resultados_.GH != null)
                {
                    Documento.Add(Chunk.Newline);
                    Write_Gastos(resultados_.GH);
                }
                // Same Version rule as the SISMO branch, reading ResumenResultados.HIDRO.
                if (!string.IsNullOrEmpty(evaluacion.ResumenResultados.HIDRO.Version))
                {
                    Documento.Add(new Paragraph(" "));
                    Documento.Add(new Paragraph(evaluacion.ResumenResultados.HIDRO.Version, FormatoText));
                }
            }
        }

        /// <summary>
        /// Writes one Ramo's technical results: an optional new-page header, a three-column table
        /// of insured values, deviations, premiums and PML, and a two-column quota table. When
        /// Recargo is non-zero, that quota table gains surcharged rows.
        /// </summary>
        private void PDF_DetalleCotizacion_SISMOHIDRO(RAMO ramo, ResultadoModel resultados, List<ItemTecnico> items, bool new_page = false)
        {
            PdfPTable table;
            PdfPCell celdaTitulo;

            if (new_page)
            {
                // The new page comes first so the date, logo and anchor open the block. The anchor
                // names must stay "sismo" and "hidro" to match the links in Write_Resultados.
                Documento.NewPage();

                #region Logotipo11
                // LOGO is decoded from Base64 on every call; Convert.FromBase64String throws
                // FormatException if the text is not valid Base64.
                Image logo = Image.GetInstance(Convert.FromBase64String(LOGO));
                float width = 0f;
                // Aspect-preserving scale: factor brings the height to _h, then both sides are
                // halved. Example: a 400x200 image with _h 100 gives factor 0.5, width 200, drawn
                // at 100x50.
                float factor = _h / logo.Height;
                width = logo.Width * factor;

                logo.BorderWidth = 0;
                // Image.RIGHT_ALIGN places the logo on the right.
                logo.Alignment = Image.RIGHT_ALIGN;
                logo.ScaleAbsolute(width / 2, _h / 2);

                // Today's date in the current culture's short format, placed above the logo.
                Documento.Add(new Paragraph(DateTime.Today.ToShortDateString(), FormatoDate));
                Documento.Add(logo);

                var p4 = new Paragraph();
                // An Anchor with Name creates a named destination. The visible text is the
                // Resultados_Riesgo label plus the upper-cased SISMO or HIDRO label.
                p4.Add(new Anchor(CultureHelper.GetValue("Resultados_Riesgo") + " " + (ramo == RAMO.SISMO ? CultureHelper.GetValue("Sismo").ToUpper() : CultureHelper.GetValue("Hidro").ToUpper()), PDFConfig.titleFont) { Name = ramo == RAMO.SISMO ? "sismo" : "hidro" });

                p4.Alignment = Element.ALIGN_CENTER;
                Documento.Add(p4);

                Documento.Add(Chunk.Newline);
                #endregion
            }

            #region Resultados técnicos

            // Cells are added in groups of three, a header row then its value row, so each group
            // fills exactly one row of this three-column table.
            table = new PdfPTable(3);
            table.WidthPercentage = 100f;

            celdaTitulo = new PdfPCell(new Phrase(CultureHelper.GetValue("Resultados_Tarifas_Tecnicas"), FormatoTitulo));
            celdaTitulo.Colspan = 3;
            celdaTitulo.Border = Rectangle.NO_BORDER;
            celdaTitulo.HorizontalAlignment = Element.ALIGN_CENTER;
            table.AddCell(celdaTitulo);

            PdfPTable tableEspaciado = table;

            PdfPCell celdaFila_espaciado = new PdfPCell(new Phrase(""));
            celdaFila_espaciado.Colspan = 3;
            celdaFila_espaciado.Border = Rectangle.NO_BORDER;
            celdaFila_espaciado.MinimumHeight = 10f;

            tableEspaciado.AddCell(celdaFila_espaciado);

            //Valor asegurable-cobertura-Valor retenido

            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Valor_Asegurable"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Valor_Asegurado_Total"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Valor_Asegurado_Retenido"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.ValorAsegurable), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.ValorAsegurado), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.ValorRetenido), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });

            //Se genera los encabezados de tabla para muestro de claolo de cuota variable detalle de resultados
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Desviacion_Total"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Desviacion_Retenida"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Desviacion_GroundUP"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

            // The Desviacion columns are filled from the SP* fields of the result model.
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.SPTotal), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.SPRetenido), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.SPGroundUp), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });

            //Se genera los encabezados de tabla para muestro de claolo de cuota variable detalle de resultados
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Total"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Retenida"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_GroundUP"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PrimaTotal), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PrimaRetenida), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PrimaGrounUp), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });

            //Se genera los encabezados de tabla para muestro de claolo de cuota variable detalle de resultados
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Total"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Retenido"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_GroundUp"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PMLTotal), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PMLRetenido), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PMLGroundUp), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });

            // The first table is added before the quota table is built, so the two appear as
            // separate tables one after the other.
            Documento.Add(table);

            //Insertamos resultados de cuota
            table = new PdfPTable(2);
            // Two columns, total and retained. When Recargo is non-zero, this table gets two more
            // header and value row pairs.
            table.WidthPercentage = 100f;

            //Se genera los encabezados de tabla para muestro de claolo de cuota variable detalle de resultados
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Total"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Retenida"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

            // CTT and CTR are strings printed as given, without passing through CF.GetCurrency.
            table.AddCell(new PdfPCell(new Phrase(resultados.CTT, FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            table.AddCell(new PdfPCell(new Phrase(resultados.CTR, FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });

            // With Recargo 0, only the base quota row is written; any other value, negative
            // included, adds the loaded premium and quota rows.
            if (Recargo != 0)
            {
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Total_Cargos") + "(" + Recargo.ToString() + "%)  ", FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Retenida_Cargos") + "(" + Recargo.ToString() + "%)  ", FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

                // Worked case: Recargo 10, PrimaTotal 5000 and ValorAsegurable 2,000,000 give CQTR
                // 1.1, TTF 5500, and CQTF = 5500 / 2,000,000 × 1000 = 2.75 per thousand.
                double CQTR = (1 + Recargo / 100);
                double TTF = resultados.PrimaTotal * CQTR;
                double TRF = resultados.PrimaRetenida * CQTR;
                // Quota per thousand of insured or retained value. The division is floating point,
                // so a zero ValorAsegurable or ValorRetenido yields Infinity or NaN instead of
                // throwing.
                double CQTF = (TTF / resultados.ValorAsegurable) * 1000;
                double CQTRF = (TRF / resultados.ValorRetenido) * 1000;

                // The loaded premiums are turned into text with the current culture's number
                // format before CF.GetCurrency receives them, with true as its flag.
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(TTF.ToString(), true), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(TRF.ToString(), true), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });

                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Total_Cargos") + "(" + Recargo.ToString() + "%)", FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Retenida_Cargos") + "(" + Recargo.ToString() + "%) ", FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER });

                // NaN or Infinity prints the Sin_Cuota label. Otherwise the quota is rounded to 4
                // decimals and followed by the Al_Millar label; 2.75 shows as "2.75" and that
                // label.
                table.AddCell(new PdfPCell(new Phrase(double.IsNaN(CQTF) || double.IsInfinity(CQTF)
                                                    ? CultureHelper.GetValue("Sin_Cuota")
                                                    : Math.Round(CQTF, 4).ToString() + " " + CultureHelper.GetValue("Al_Millar"), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(double.IsNaN(CQTRF) || double.IsInfinity(CQTRF)
                                                    ? CultureHelper.GetValue("Sin_Cuota")
                                                    : Math.Round(CQTRF, 4).ToString() + " " + CultureHelper.GetValue("Al_Millar"), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER });
            }
            // The quota table is added after the optional surcharge rows, so every row sits in one
            // table.
            Documento.Add(table);
            #endregion
        }


        /// <summary>
        /// Four-column reference table: a header row, then one value row with quote identifier,
        /// coverage, currency and portfolio type.
        /// </summary>
        private void Write_Detalle_Evaluacion(ResultadosViewModel evaluacion)
        {
            PdfPTable table = new PdfPTable(4);
            table.WidthPercentage = 100f;

            PdfPCell celdaTitulo = new PdfPCell(new Phrase(CultureHelper.GetValue("Datos_Referencia"), FormatoTitulo));
            celdaTitulo.Colspan = 4;
            celdaTitulo.Border = Rectangle.NO_BORDER;
            celdaTitulo.HorizontalAlignment = Element.ALIGN_CENTER;
            table.AddCell(celdaTitulo);

            PdfPTable tableEspaciado = table;

            PdfPCell celdaFila_espaciado = new PdfPCell(new Phrase(""));
            celdaFila_espaciado.Colspan = 4;
            celdaFila_espaciado.Border = Rectangle.NO_BORDER;
            celdaFila_espaciado.MinimumHeight = 10f;

            tableEspaciado.AddCell(celdaFila_espaciado);

            // Header cells are built first, and the same variables are then reassigned to value
            // cells, so both rows keep the same column order.
            PdfPCell cellCotizacion = new PdfPCell(new Phrase(CultureHelper.GetValue("Cotizacion"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER };
            PdfPCell cellCobertura = new PdfPCell(new Phrase(CultureHelper.GetValue("Cobertura"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER };
            PdfPCell cellMoneda = new PdfPCell(new Phrase(CultureHelper.GetValue("Moneda"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER };
            PdfPCell cellTipoCartera = new PdfPCell(new Phrase(CultureHelper.GetValue("Tipo_Cartera"), FormatoTitTex)) { HorizontalAlignment = Element.ALIGN_CENTER };

            table.AddCell(cellCotizacion);
            table.AddCell(cellCobertura);
            table.AddCell(cellMoneda);
            table.AddCell(cellTipoCartera);

            cellCotizacion = new PdfPCell(new Phrase(evaluacion.Identificador, FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };

            // The coverage cell shows the upper-cased localized label for SISMO, HIDRO or AMBOS.
            if (evaluacion.Ramo == RAMO.SISMO)
            {
                cellCobertura = new PdfPCell(new Phrase(CultureHelper.GetValue("Sismo").ToUpper(), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            }
            else if (evaluacion.Ramo == RAMO.HIDRO)
            {
                cellCobertura = new PdfPCell(new Phrase(CultureHelper.GetValue("Hidro").ToUpper(), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            }
            else if (evaluacion.Ramo == RAMO.AMBOS)
            {
                cellCobertura = new PdfPCell(new Phrase(CultureHelper.GetValue("Ambos").ToUpper(), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            }

            // The currency resource key comes from Moneda's ToString: lower-cased, then
            // title-cased with the current UI culture. For example, EURO becomes the key Euro.
            cellMoneda = new PdfPCell(new Phrase(CultureHelper.GetValue(CultureHelper.GetCurrentUICulture().TextInfo.ToTitleCase((evaluacion.Moneda).ToString().ToLower())), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            // TipoCartera's ToString is used as the key unchanged, without the case conversion
            // applied to the currency.
            cellTipoCartera = new PdfPCell(new Phrase(CultureHelper.GetValue(evaluacion.TipoCartera.ToString()), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };

            table.AddCell(cellCotizacion);
            table.AddCell(cellCobertura);
            table.AddCell(cellMoneda);
            table.AddCell(cellTipoCartera);

            Documento.Add(table);

            // The blank line separates this table from the results section that Write_Resultados
            // adds next.
            Documento.Add(Chunk.Newline);

        }

        /// <summary>
        /// First-page header: date, logo scaled as in PDF_DetalleCotizacion_SISMOHIDRO, report
        /// title, and a line with the quote identifier.
        /// </summary>
        private void Write_Titulo_Logotipo(ResultadosViewModel evaluacion)
        {
            #region Logotipo
            Image logo = Image.GetInstance(Convert.FromBase64String(LOGO));
            float width = 0f;
            float factor = _h / logo.Height;
            width = logo.Width * factor;

            logo.BorderWidth = 0;
            logo.Alignment = Image.RIGHT_ALIGN;
            // Same arithmetic as the new-page header: height half of _h, width kept in proportion.
            logo.ScaleAbsolute(width / 2, _h / 2);

            Documento.Add(new Paragraph(DateTime.Today.ToShortDateString(), FormatoDate));
            Documento.Add(logo);
            #endregion

            Documento.Add(new Paragraph(CultureHelper.GetValue("Reporte_Resultados"), PDFConfig.titleFont));
            // No font is given, so this line uses the Paragraph default font rather than
            // FormatoText.
            Documento.Add(new Paragraph(CultureHelper.GetValue("Cotizacion") + " " + evaluacion.Identificador));

            Documento.Add(Chunk.Newline);
        }
    }
}
