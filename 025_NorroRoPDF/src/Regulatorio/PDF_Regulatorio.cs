/*
 * Builds the regulatory results report as a PDF, writing into the Documento inherited from
 * PdfBase. PDF_ReporteEvaluacion is the entry point. It stores the surcharge percentage and the
 * ResultadosGenerales in fields, then writes the heading, the reference data table and the
 * results, in that order, so later helpers can read those fields. Write_Resultados picks the
 * earthquake, flood or combined layout from evaluacion.Ramo. For each line of business it writes
 * the technical tables, the return-period PML table with an optional highlighted custom row, an
 * optional version note and the expense table. Headings and labels are looked up by key through
 * CultureHelper.GetValue.
 */
using WELTEZO.Chart;
using Font = iTextSharp.text.Font;
using iTextSharp.text;
using iTextSharp.text.html;
using iTextSharp.text.pdf;
using iTextSharp.text.xml;
using NorroRo.Common;
using NorroRo.Common.Resultados;
using NorroRo.Common.ViewsModels;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.Linq;
using iTextSharp.text.pdf.draw;
using Microsoft.Extensions.Logging;
using NorroRo.Common.Evaluacion;

namespace NorroRo.PDF.Regulatorio
{
    public class PDF_Regulatorio : PdfBase, IRCloud_PDF
    {
        /// <summary>
        /// Set by PDF_ReporteEvaluacion and read by Write_Resultados for the custom PML period
        /// strings and the GS and GH expense dictionaries. It stays null until that call.
        /// </summary>
        ResultadosGenerales resultados_;
        /// <summary>
        /// Surcharge percentage copied from the evaluation. When it is non-zero,
        /// PDF_DetalleCotizacion_SISMOHIDRO adds rows with premiums and rates net of it.
        /// </summary>
        double Recargo;
        /// <summary>
        /// All setup is passed to PdfBase; the report fields stay unset until PDF_ReporteEvaluacion
        /// runs.
        /// </summary>
        public PDF_Regulatorio(ILogger _logger, string logo = null, string name_file = null, PDFConfig customConfig = null, bool landscape = false) : base(_logger, logo, name_file, customConfig, landscape)
        {
        }

        /// <summary>
        /// Both fields are assigned before any writer runs, because Write_Resultados dereferences
        /// resultados_ and the technical tables read Recargo. The three writers then add their
        /// content to the document in reading order.
        /// </summary>
        public void PDF_ReporteEvaluacion(ResultadosGenerales resultados_, ResultadosViewModel evaluacion)
        {
            Recargo = evaluacion.Recargo;
            this.resultados_ = resultados_;
            Write_Titulo_Logotipo(evaluacion);
            Write_Detalle_Evaluacion(evaluacion);
            Write_Resultados(evaluacion);
        }

        /// <summary>
        /// Writes the expense table: one row per item with its percentage inside the label and the
        /// amounts under its T and R keys, then a totals row. The dictionary must hold every key
        /// read here, since the indexer throws KeyNotFoundException for a missing one.
        /// </summary>
        private void Write_Gastos(Dictionary<string, string> gasto)
        {
            // This is an exact string match, so only the text "0" skips the table; "0.00" would
            // still print it. Either total being "0" is enough to write nothing.
            if (gasto["TotalT"] == "0" || gasto["TotalR"] == "0")
                return;
            iTextSharp.text.pdf.PdfPTable table = new PdfPTable(3);
            table.WidthPercentage = 100;
            // Title spans the three columns with no border, above a borderless spacer row at least
            // 10 points high.
            PdfPCell titulo_gasto_cell = new PdfPCell(new Phrase(CultureHelper.GetValue("Gastos"), FormatoTitulo))
            {
                Colspan = 3,
                Border = Rectangle.NO_BORDER,
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            table.AddCell(titulo_gasto_cell);
            table.AddCell(new PdfPCell(new Phrase("")) { Colspan = 3, Border = Rectangle.NO_BORDER, MinimumHeight = 10 });
            // The percentage is appended as stored: a Comision value of "5" reads as the localized
            // label followed by "5%".
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Comision") + " " + gasto["Comision"] + "%", FormatoTitulo))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["ComisionT"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["ComisionR"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Utilidad") + " " + gasto["Utilidad"] + "%", FormatoTitulo))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["UtilidadT"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["UtilidadR"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Operacion") + " " + gasto["Operacion"] + "%", FormatoTitulo))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["OperacionT"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["OperacionR"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Costo_XL") + " " + gasto["Costo"] + "%", FormatoTitulo))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["CostoT"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["CostoR"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            // The totals row has no percentage in its label.
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Total"), FormatoTitulo))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["TotalT"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(gasto["TotalR"], false), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            Documento.Add(table);
        }

        /// <summary>
        /// Writes the PML table by return period, with the custom period added and highlighted when
        /// one is given.
        /// </summary>
        private void Write_PML(List<Periodo> periodos, Periodo custom)
        {
            if (periodos == null)
                return;
            // The custom period is added to the list that was passed in, not to a copy, so the
            // caller's PeriodosSismo or PeriodosHidro list keeps the extra entry afterwards.
            if (custom != null)
                periodos.Add(custom);
            // OrderBy is stable, so a custom year equal to an existing one lands after it. For
            // example, years 100 and 500 with a custom 250 print as 100, 250, 500.
            periodos = periodos.OrderBy(i => i.Anio).ToList();
            iTextSharp.text.pdf.PdfPTable table = new PdfPTable(3);
            table.WidthPercentage = 100;
            PdfPCell titulo_pml_cell = new PdfPCell(new Phrase(CultureHelper.GetValue("Resultados_PML"), FormatoTitulo))
            {
                Colspan = 4,
                Border = Rectangle.NO_BORDER,
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            table.AddCell(titulo_pml_cell);
            table.AddCell(new PdfPCell(new Phrase("")) { Colspan = 4, Border = Rectangle.NO_BORDER, MinimumHeight = 10 });
            // Heading row: return period, total PML and retained PML.
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Periodo_Retorno"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Total"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Retenido"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            foreach (Periodo p in periodos)
            {
                // One row per period: the year followed by the localized word for years, then
                // total and retained PML. Rows where p.Equals(custom) holds get a yellow
                // background and the rest white. GroundUp is not printed.
                table.AddCell(new PdfPCell(new Phrase(String.Format("{0} {1}", p.Anio, CultureHelper.GetValue("Anios")), FormatoText))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    BackgroundColor = p.Equals(custom) ? WebColors.GetRgbColor("#FFFF00") : WebColors.GetRgbColor("#FFFFFF")//0=Left, 1=Centre, 2=Right
                });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(p.Total), FormatoText))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    BackgroundColor = p.Equals(custom) ? WebColors.GetRgbColor("#FFFF00") : WebColors.GetRgbColor("#FFFFFF")//0=Left, 1=Centre, 2=Right
                });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(p.Retenido), FormatoText))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    BackgroundColor = p.Equals(custom) ? WebColors.GetRgbColor("#FFFF00") : WebColors.GetRgbColor("#FFFFFF")//0=Left, 1=Centre, 2=Right
                });
            }
            Documento.Add(table);

        }

        /// <summary>
        /// Chooses the layout from evaluacion.Ramo. AMBOS puts each line of business on its own
        /// page, reached through links at the top. SISMO or HIDRO writes one section on the current
        /// page. Any other Ramo value writes nothing here.
        /// </summary>
        private void Write_Resultados(ResultadosViewModel evaluacion)
        {
            if (evaluacion.Ramo == RAMO.AMBOS)
            {

                //Salto de línea.
                Documento.Add(Chunk.Newline);
                // Internal link. The "#sismo" reference targets the anchor named "sismo" that
                // PDF_DetalleCotizacion_SISMOHIDRO creates when it opens a new page. "#hidro"
                // works the same way.
                Anchor anchor = new Anchor(CultureHelper.GetValue("Ir_Sismo"), TituloLink);
                anchor.Reference = "#sismo";
                Paragraph paragraph = new Paragraph();
                paragraph.Add(anchor);
                paragraph.Alignment = Element.ALIGN_CENTER;
                Documento.Add(paragraph);

                //Salto de línea.
                Documento.Add(Chunk.Newline);
                anchor = new Anchor(CultureHelper.GetValue("Ir_Hidro"), TituloLink);

                anchor.Reference = "#hidro";
                paragraph = new Paragraph();
                paragraph.Add(anchor);
                paragraph.Alignment = Element.ALIGN_CENTER;
                Documento.Add(paragraph);

                //Sismo
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.SISMO, evaluacion.ResumenResultados.SISMO, evaluacion.TecnicosSismo, true);
                Documento.Add(Chunk.Newline);
                // Custom earthquake period built from Pml_P, Pml_T, Pml_R and Pml_G. resultados_
                // must be non-null here. In this branch only Pml_P is tested for emptiness, so
                // once it is set the other three must parse as numbers. Parsing follows the
                // current culture's number format.
                Periodo pml_customs = null;
                if (!String.IsNullOrEmpty(resultados_.Pml_P))
                {
                    pml_customs = new Periodo
                    {
                        Anio = int.Parse(resultados_.Pml_P),
                        Total = Double.Parse(resultados_.Pml_T),
                        Retenido = Double.Parse(resultados_.Pml_R),
                        GroundUp = Double.Parse(resultados_.Pml_G)
                    };
                }
                // Write_PML writes nothing when PeriodosSismo is null, even if a custom period was
                // built.
                Write_PML(evaluacion.PeriodosSismo, pml_customs);

                // In this combined layout the version note comes before the expense table, whereas
                // the single layouts print expenses first.
                if (!String.IsNullOrEmpty(evaluacion.ResumenResultados.SISMO.Version))
                {
                    Documento.Add(new Paragraph(" "));
                    Documento.Add(new Paragraph(evaluacion.ResumenResultados.SISMO.Version, FormatoText));
                }

                Documento.Add(Chunk.Newline);
                if (resultados_ != null && resultados_.GS != null)
                    Write_Gastos(resultados_.GS);
                //Hidro
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.HIDRO, evaluacion.ResumenResultados.HIDRO, evaluacion.TecnicosHidro, true);
                Documento.Add(Chunk.Newline);
                // Reset so the earthquake custom period cannot carry into the flood table. The
                // flood values come from the fields ending in 2.
                pml_customs = null;
                if (!String.IsNullOrEmpty(resultados_.Pml_P2))
                {
                    pml_customs = new Periodo
                    {
                        Anio = int.Parse(resultados_.Pml_P2),
                        Total = Double.Parse(resultados_.Pml_T2),
                        Retenido = Double.Parse(resultados_.Pml_R2),
                        GroundUp = Double.Parse(resultados_.Pml_G2)
                    };
                }
                Write_PML(evaluacion.PeriodosHidro, pml_customs);

                if (!String.IsNullOrEmpty(evaluacion.ResumenResultados.HIDRO.Version))
                {
                    Documento.Add(new Paragraph(" "));
                    Documento.Add(new Paragraph(evaluacion.ResumenResultados.HIDRO.Version, FormatoText));
                }

                Documento.Add(Chunk.Newline);
                if (resultados_ != null && resultados_.GH != null)
                    Write_Gastos(resultados_.GH);
            }
            else if (evaluacion.Ramo == RAMO.SISMO)
            {

                // Each empty total, retained or ground-up string falls back to "0" before parsing,
                // so a non-empty Pml_P alone is enough to get the custom row.
                Periodo pml_sismo = null;
                if (!String.IsNullOrEmpty(resultados_.Pml_P))
                {
                    pml_sismo = new Periodo
                    {
                        Anio = int.Parse(String.IsNullOrEmpty(resultados_.Pml_P) ? "0" : resultados_.Pml_P),
                        Total = Double.Parse(String.IsNullOrEmpty(resultados_.Pml_T) ? "0" : resultados_.Pml_T),
                        Retenido = Double.Parse(String.IsNullOrEmpty(resultados_.Pml_R) ? "0" : resultados_.Pml_R),
                        GroundUp = Double.Parse(String.IsNullOrEmpty(resultados_.Pml_G) ? "0" : resultados_.Pml_G)
                    };
                }
                // Passing false keeps this section on the current page, under the reference table,
                // with no repeated logo and no named anchor.
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.SISMO, evaluacion.ResumenResultados.SISMO, evaluacion.TecnicosSismo, false);
                Documento.Add(Chunk.Newline);
                Write_PML(evaluacion.PeriodosSismo, pml_sismo);

                // Expenses follow the PML table after a blank line and come before the version
                // note.
                if (resultados_ != null && resultados_.GS != null)
                {
                    Documento.Add(Chunk.Newline);
                    Write_Gastos(resultados_.GS);
                }
                if (!String.IsNullOrEmpty(evaluacion.ResumenResultados.SISMO.Version))
                {
                    Documento.Add(new Paragraph(" "));
                    Documento.Add(new Paragraph(evaluacion.ResumenResultados.SISMO.Version, FormatoText));
                }
            }
            else if (evaluacion.Ramo == RAMO.HIDRO)
            {
                Periodo pml_hidro = null;
                // The same rule as the earthquake branch applies: an empty Pml_P2 leaves no custom
                // row, and an empty total, retained or ground-up value becomes zero.
                if (!String.IsNullOrEmpty(resultados_.Pml_P2))
                {
                    pml_hidro = new Periodo
                    {
                        Anio = int.Parse(resultados_.Pml_P2),
                        Total = Double.Parse(String.IsNullOrEmpty(resultados_.Pml_T2) ? "0" : resultados_.Pml_T2),
                        Retenido = Double.Parse(String.IsNullOrEmpty(resultados_.Pml_R2) ? "0" : resultados_.Pml_R2),
                        GroundUp = Double.Parse(String.IsNullOrEmpty(resultados_.Pml_G2) ? "0" : resultados_.Pml_G2)
                    };
                }
                // Same order as the earthquake section, using the flood summary, technical items
                // and periods.
                PDF_DetalleCotizacion_SISMOHIDRO(RAMO.HIDRO, evaluacion.ResumenResultados.HIDRO, evaluacion.TecnicosHidro, false);
                Documento.Add(Chunk.Newline);
                Write_PML(evaluacion.PeriodosHidro, pml_hidro);

                if (resultados_ != null && resultados_.GH != null)
                {
                    Documento.Add(Chunk.Newline);
                    Write_Gastos(resultados_.GH);
                }

                if (!String.IsNullOrEmpty(evaluacion.ResumenResultados.HIDRO.Version))
                {
                    Documento.Add(new Paragraph(" "));
                    Documento.Add(new Paragraph(evaluacion.ResumenResultados.HIDRO.Version, FormatoText));
                }
            }
        }

        /// <summary>
        /// Writes the technical results for one line of business: insured values, premiums and PML,
        /// rates and, when Recargo is non-zero, premiums and rates net of the surcharge. With
        /// new_page it first starts a page carrying the date, the logo and a centered heading that
        /// is also the link target.
        /// </summary>
        private void PDF_DetalleCotizacion_SISMOHIDRO(RAMO ramo, ResultadoModel resultados, List<ItemTecnico> items, bool new_page = false)
        {
            iTextSharp.text.pdf.PdfPTable table;
            PdfPCell titulo_cell;
            if (new_page)
            {
                Documento.NewPage();

                // The logo scale keeps the aspect ratio and then halves the size. A 400×200 logo
                // with _h of 100 gives a factor of 0.5 and a width of 200, so the final size is
                // 100×50.
                Image logo_ = Image.GetInstance(Convert.FromBase64String(LOGO));

                float logoWidth = 0;
                var logoPercentage = _h / logo_.Height;
                logoWidth = logo_.Width * logoPercentage;
                logo_.BorderWidth = 0;
                logo_.Alignment = Element.ALIGN_RIGHT;
                logo_.ScaleAbsolute(logoWidth / 2, _h / 2);

                Documento.Add(new Paragraph(DateTime.Today.ToShortDateString(), FormatoDate));
                Documento.Add(logo_);

                Paragraph paragraph = new Paragraph();
                // The anchor Name "sismo" or "hidro" is what the links written at the top of the
                // combined layout jump to. The heading text ends with the upper-cased
                // line-of-business name.
                paragraph.Add(new Anchor(CultureHelper.GetValue("Resultados_Riesgo") + (" " + (ramo == RAMO.SISMO ? CultureHelper.GetValue("Sismo").ToUpper() : CultureHelper.GetValue("Hidro").ToUpper())), PDFConfig.titleFont) { Name = ramo == RAMO.SISMO ? "sismo" : "hidro" });
                paragraph.Alignment = Element.ALIGN_CENTER;
                Documento.Add(paragraph);

                Documento.Add(Chunk.Newline);
            }
            #region Total / Retenido

            // Three-column table: insurable value, total insured value and retained insured value,
            // with headings above values.
            table = new PdfPTable(3);
            table.WidthPercentage = 100;
            titulo_cell = new PdfPCell(new Phrase(CultureHelper.GetValue("Resultados_Tarifas_Tecnicas"), FormatoTitulo))
            {
                Colspan = 3,
                Border = Rectangle.NO_BORDER,
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            table.AddCell(titulo_cell);
            table.AddCell(new PdfPCell(new Phrase("")) { Colspan = 3, Border = Rectangle.NO_BORDER, MinimumHeight = 10 });

            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Valor_Asegurable"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Valor_Asegurado_Total"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Valor_Asegurado_Retenido"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });

            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.ValorAsegurable), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.ValorAsegurado), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.ValorRetenido), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            Documento.Add(table);

            #endregion

            // Two-column table holding premiums and then PML, each as a heading row followed by a
            // value row.
            table = new PdfPTable(2);
            table.WidthPercentage = 100;

            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Total"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Retenida"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PrimaTotal), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PrimaRetenida), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Total"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("PML_Retenido"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PMLTotal), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(resultados.PMLRetenido), FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            Documento.Add(table);

            table = new PdfPTable(2);
            table.WidthPercentage = 100;
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Total"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Retenida"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            // CTT and CTR are printed as given, without passing through CF.GetCurrency like the
            // other amounts.
            table.AddCell(new PdfPCell(new Phrase(resultados.CTT, FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            table.AddCell(new PdfPCell(new Phrase(resultados.CTR, FormatoText))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            });
            // With a zero Recargo, this table holds only the two rate headings and their values.
            if (Recargo != 0)
            {
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Total_Cargos") + "(" + Recargo.ToString() + "%)  "
                    , FormatoTitTex))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Prima_Retenida_Cargos") + "(" + Recargo.ToString() + "%)  ", FormatoTitTex))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                // Converts the percentage into a factor and divides it out of the premiums. For
                // example, Recargo 10 gives 1.1, so a total premium of 1,100 becomes 1,000.
                double Recargo_ = 1 + (Recargo / 100);
                double PrimaT_cargo = resultados.PrimaTotal / Recargo_;
                double PrimaR_cargo = resultados.PrimaRetenida / Recargo_;
                // Both rates are per thousand of the insurable value, including the retained one.
                // For example, 1,000 / 500,000 × 1,000 = 2. A zero ValorAsegurable gives Infinity,
                // or NaN when the premium is also zero.
                double CTT_cargo = PrimaT_cargo / resultados.ValorAsegurable * 1000;
                double CTR_cargo = PrimaR_cargo / resultados.ValorAsegurable * 1000;

                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(PrimaT_cargo.ToString(), true), FormatoText))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                table.AddCell(new PdfPCell(new Phrase(CF.GetCurrency(PrimaR_cargo.ToString(), true), FormatoText))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Total_Cargos")
                    + "(" + Recargo.ToString() + "%)", FormatoTitTex))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                table.AddCell(new PdfPCell(new Phrase(CultureHelper.GetValue("Cuota_Retenida_Cargos")
                    + "(" + Recargo.ToString() + "%) ", FormatoTitTex))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                // Non-finite rates print the Sin_Cuota text. Finite rates are rounded to four
                // decimals and followed by the Al_Millar text.
                table.AddCell(new PdfPCell(new Phrase(!(Double.IsNaN(CTT_cargo) || Double.IsInfinity(CTT_cargo)) ? Math.Round(CTT_cargo, 4).ToString() + " " + CultureHelper.GetValue("Al_Millar") : CultureHelper.GetValue("Sin_Cuota"), FormatoText))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                table.AddCell(new PdfPCell(new Phrase(!(Double.IsNaN(CTR_cargo) || Double.IsInfinity(CTR_cargo)) ? Math.Round(CTR_cargo, 4).ToString() + " " + CultureHelper.GetValue("Al_Millar") : CultureHelper.GetValue("Sin_Cuota"), FormatoText))
                {
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
            }
            Documento.Add(table);
        }

        /// <summary>
        /// Writes the reference data table: a title row, a spacer, four headings, and one row with
        /// the quote identifier, line of business, currency and portfolio type.
        /// </summary>
        private void Write_Detalle_Evaluacion(ResultadosViewModel evaluacion)
        {
            iTextSharp.text.pdf.PdfPTable table = new PdfPTable(4);
            table.WidthPercentage = 100;
            PdfPCell grafico_resultados = new PdfPCell(new Phrase(CultureHelper.GetValue("Datos_Referencia"), FormatoTitulo))
            {
                Colspan = 4,
                Border = Rectangle.NO_BORDER,
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            table.AddCell(grafico_resultados);
            table.AddCell(new PdfPCell(new Phrase("")) { Colspan = 4, Border = Rectangle.NO_BORDER, MinimumHeight = 10 });

            PdfPCell cotizacion = new PdfPCell(new Phrase(CultureHelper.GetValue("Cotizacion"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            PdfPCell ramo = new PdfPCell(new Phrase(CultureHelper.GetValue("Cobertura"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            PdfPCell moneda = new PdfPCell(new Phrase(CultureHelper.GetValue("Moneda"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            PdfPCell cartera = new PdfPCell(new Phrase(CultureHelper.GetValue("Tipo_Cartera"), FormatoTitTex))
            {
                HorizontalAlignment = Element.ALIGN_CENTER
            };
            table.AddCell(cotizacion);
            table.AddCell(ramo);
            table.AddCell(moneda);
            table.AddCell(cartera);

            // The heading cell variables are reused for the values. If Ramo matches none of the
            // three values tested, ramo still holds the Cobertura heading cell created above.
            cotizacion = new PdfPCell(new Phrase(evaluacion.Identificador, FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            if (evaluacion.Ramo == RAMO.SISMO)
            {
                ramo = new PdfPCell(new Phrase(CultureHelper.GetValue("Sismo").ToUpper(), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            }
            else if (evaluacion.Ramo == RAMO.HIDRO)
            {
                ramo = new PdfPCell(new Phrase(CultureHelper.GetValue("Hidro").ToUpper(), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            }
            else if (evaluacion.Ramo == RAMO.AMBOS)
            {
                ramo = new PdfPCell(new Phrase(CultureHelper.GetValue("Ambos").ToUpper(), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            }
            // The text form of Moneda is used as the CultureHelper key.
            moneda = new PdfPCell(new Phrase(CultureHelper.GetValue(evaluacion.Moneda.ToString()), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            // Portfolio type is always the REGULATORIA text in this report.
            cartera = new PdfPCell(new Phrase(CultureHelper.GetValue("REGULATORIA"), FormatoText)) { HorizontalAlignment = Element.ALIGN_CENTER };
            table.AddCell(cotizacion);
            table.AddCell(ramo);
            table.AddCell(moneda);
            table.AddCell(cartera);
            Documento.Add(table);

            Documento.Add(new Paragraph(" "));
        }

        /// <summary>
        /// Opens the report with today's date in the current culture's short date format and the
        /// logo, scaled as on the section pages. The report title and the quote identifier follow.
        /// </summary>
        private void Write_Titulo_Logotipo(ResultadosViewModel evaluacion)
        {
            Image logo_ = Image.GetInstance(Convert.FromBase64String(LOGO));

            float logoWidth = 0;
            var logoPercentage = _h / logo_.Height;
            logoWidth = logo_.Width * logoPercentage;
            logo_.BorderWidth = 0;
            logo_.Alignment = Element.ALIGN_RIGHT;
            logo_.ScaleAbsolute(logoWidth / 2, _h / 2);

            Documento.Add(new Paragraph(DateTime.Today.ToShortDateString(), FormatoDate));
            Documento.Add(logo_);
            Documento.Add(new Paragraph(CultureHelper.GetValue("Reporte_Resultados"), PDFConfig.titleFont));
            Documento.Add(new Paragraph(CultureHelper.GetValue("Cotizacion") + " " + evaluacion.Identificador));
            // Salto de línea.
            Documento.Add(Chunk.Newline);
        }

    }
}
