/*
 * Renders three PNG line charts from a report model's loss data: scaled monetary values by return
 * period, percentage values by return period, and three probability series plotted against total
 * percentage. Each chart method builds its own chart, takes axis ranges from the first and last
 * data entries, adds one point per entry whose year is nonzero, and draws. The shared Path_archivo
 * picks the destination: null stores the image in a new MemoryStream on the model, otherwise the
 * image goes to that file. Leyenda gives the monetary chart its magnitude label and divisor.
 * Failures are printed to the console, not thrown.
 */
using WELTEZO.Chart;
using WELTEZO.Chart.Enums;
using WELTEZO.Chart.General;
using NorroRo.PDF.Reporte;
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

namespace NorroRo.PDF
{
    public class GraficaPML
    {
        /// <summary>
        /// Supplies every data series and also receives the in-memory images; it is not checked
        /// here, so a null model only shows up as an exception caught inside each chart method.
        /// </summary>
        private readonly ReporteModel reporteModel;
        /// <summary>
        /// Currency text placed in parentheses in the monetary chart's Y title; null leaves the
        /// parentheses out.
        /// </summary>
        private readonly string moneda;

        /// <summary>
        /// One destination for all three methods: null means a MemoryStream on the model, and when
        /// set, calling several methods with the same path makes each image overwrite the previous
        /// file.
        /// </summary>
        public string Path_archivo { get; set; }

        public GraficaPML(ReporteModel reporteModel, string Moneda)
        {
            this.reporteModel = reporteModel;
            moneda = Moneda;
        }
        /// <summary>
        /// Monetary chart: values are divided by one unit (million, thousand or one) so the Y axis
        /// shows small numbers, with the unit word appended to the Y title.
        /// </summary>
        public void Grafica()
        {
            try
            {
                WELTEZO.Chart.ChartWELTEZO chart = new WELTEZO.Chart.ChartWELTEZO
                {
                    Width = 900,
                    Height = 600
                };
                chart.AxisX.Title = "Periodo de Retorno";
                chart.AxisX.AxisFont = new System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Bold);
                chart.AxisX.TickFont = new System.Drawing.Font("Arial", 14);
                chart.AxisX.Min = 0;
                chart.AxisX.Interval = 500;
                // Axis ranges come from the first and last entries only, so they bound the data
                // only when the list is ordered by ascending year and value; an empty list makes
                // First and Last throw, which the catch below absorbs.
                chart.AxisX.Max = reporteModel.Pml.Last().Anio;

                double Intervalos = 50;
                // The first entry's total sets the lower end used for the step size and the last
                // entry's total sets the top of the axis.
                double maximo = reporteModel.Pml.First().PML_Total_Real;
                double maxmax = Math.Round(reporteModel.Pml.Last().PML_Total_Real, 4);
                string leyenda = "";
                // The second call overwrites the label only when the largest value is at least
                // 1000; otherwise the label from the first call stays.
                double PML = Leyenda(maximo, ref leyenda);
                double MAXPML = Leyenda(maxmax, ref leyenda);
                // Every point, and the first value that sets the step, is divided by the unit of
                // the largest value, the one the title names.
                double unidad = MAXPML != 0 ? maxmax / MAXPML : 1;
                PML = maximo / unidad;
                // Worked example: first total 20,000,000 and last 85,000,000 give unit 1,000,000,
                // PML 20 and MAXPML 85; the gap 65 is not below 10, so the step is 8.5 and the top
                // becomes 93.5.
                if (MAXPML - PML < 10)
                    Intervalos = (MAXPML - PML) / 10;
                else
                    Intervalos = (MAXPML) / 10;
                // Adds one step of headroom above the largest value so the curve does not touch
                // the top edge.
                MAXPML += Intervalos;
                chart.AxisY.Title = "PML" + (moneda != null ? " (" + moneda + ")" : "") + " " + leyenda;
                chart.AxisY.Format = "C0";
                chart.AxisY.AxisFont = new System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Bold);
                chart.AxisY.TickFont = new System.Drawing.Font("Arial", 14);
                chart.AxisY.Min = 0;
                // Math.Round uses round-half-to-even, so in the example above the step 8.5 becomes
                // 8 and the top 93.5 becomes 94.
                chart.AxisY.Interval = (float)Math.Round(Intervalos, 0);

                chart.AxisY.Max = (float)Math.Round(MAXPML, 0);

                WELTEZO.Chart.General.Series series1 = new WELTEZO.Chart.General.Series();
                series1.Title = "PML Total";
                series1.BorderWidth = 6;
                series1.Color = System.Drawing.Color.Blue;
                series1.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDot;

                WELTEZO.Chart.General.Series series2 = new WELTEZO.Chart.General.Series();
                series2.Title = "PML Retenido";
                series2.BorderWidth = 6;
                series2.Color = System.Drawing.Color.Red;
                series2.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid;

                foreach (var item in reporteModel.Pml)
                {
                    // Entries with year 0 give no point on either series but still count as First
                    // or Last for the axis ranges.
                    if (item.Anio == 0)
                        continue;

                    series1.Points.Add(new WELTEZO.Chart.General.PointSerie
                    {
                        X = item.Anio,
                        Y = (float)Math.Round(item.PML_Total_Real / unidad, 0)
                    });
                    series2.Points.Add(new WELTEZO.Chart.General.PointSerie
                    {
                        X = item.Anio,
                        Y = (float)Math.Round(item.PML_Retenida_Real / unidad, 0)
                    });
                }
                chart.Series.Add(series1);
                chart.Series.Add(series2);

                chart.Legend.Font = new System.Drawing.Font("Arial", 16);
                chart.Legend.ForeColor = System.Drawing.Color.Black;
                chart.Legend.BackColor = System.Drawing.Color.White;
                chart.Legend.ShadowOffset = 2;
                chart.Legend.BorderWidth = 3;
                chart.Legend.Position = WELTEZO.Chart.Enums.Position.RightBottom;

                chart.Draw();
                // Each call replaces the model's stream with a new one instead of reusing an
                // earlier one.
                if (Path_archivo == null)
                {                    
                    reporteModel.GraficaPML = new System.IO.MemoryStream();
                    chart.SaveImage(reporteModel.GraficaPML, WELTEZO.Chart.Enums.ImageType.PNG);
                
                }
                else
                {                   
                    chart.SaveImage(Path_archivo, WELTEZO.Chart.Enums.ImageType.PNG);                
                }
            
            }
            catch (Exception ex)
            {
                // Errors are only printed; the caller gets no exception, and the model's stream
                // stays unchanged if the failure happens before it is assigned.
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);                
            }
        }
        
        /// <summary>
        /// Plots three probability series against the total PML fraction on fixed 0 to 1
        /// probability axes, with values used as given and no unit scaling.
        /// </summary>
        public void Grafica_PerdadidaCatastrofica()
        {
            try
            {
                WELTEZO.Chart.ChartWELTEZO chart = new WELTEZO.Chart.ChartWELTEZO
                {
                    Width = 900,
                    Height = 600
                };
                chart.AxisX.Title = "PML Total (%)";
                chart.AxisX.AxisFont = new System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Bold);
                chart.AxisX.TickFont = new System.Drawing.Font("Arial", 14);
                chart.AxisX.Min = 0;
                chart.AxisX.Interval = (float)0.05;
                chart.AxisX.Format = "P2";
                decimal axisMax = Convert.ToDecimal(reporteModel.probabilidad_Ruina.Last().PMLTotal);
                // Rounds the last total up to two decimals through decimal: 0.237 becomes 23.7,
                // then 24 after ceiling, then 0.24; Convert.ToDecimal throws on NaN or
                // out-of-range values, which the catch absorbs.
                chart.AxisX.Max = (float)Convert.ToDouble(Math.Ceiling(axisMax * 100) / 100);

                chart.AxisY.Title = "Probabilidad de ruina (%)";
                chart.AxisY.Format = "P1";
                chart.AxisY.AxisFont = new System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Bold);
                chart.AxisY.TickFont = new System.Drawing.Font("Arial", 14);
                chart.AxisY.Min = 0;
                chart.AxisY.Interval = 0.1F;
                chart.AxisY.Max = 1;

                WELTEZO.Chart.General.Series series1 = new WELTEZO.Chart.General.Series();
                // The series titles are fixed text and map in order to Get50, Get150 and Get500 in
                // the loop below.
                series1.Title = "50";
                series1.BorderWidth = 4;
                series1.Color = System.Drawing.Color.Blue;
                series1.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;

                WELTEZO.Chart.General.Series series2 = new WELTEZO.Chart.General.Series();
                series2.Title = "150";
                series2.BorderWidth = 6;
                series2.Color = System.Drawing.Color.Red;
                series2.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;

                WELTEZO.Chart.General.Series series3 = new WELTEZO.Chart.General.Series();
                series3.Title = "500";
                series3.BorderWidth = 6;
                series3.Color = System.Drawing.Color.Green;
                series3.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;

                // X comes from each entry's total, so the curves follow that field rather than the
                // year; entries with year 0 are skipped as in the other charts.
                foreach (var item in reporteModel.probabilidad_Ruina)
                {
                    if (item.Anio == 0)
                        continue;

                    series1.Points.Add(new WELTEZO.Chart.General.PointSerie
                    {
                        X = (float)item.PMLTotal,
                        Y = (float)item.Get50
                    });
                    series2.Points.Add(new WELTEZO.Chart.General.PointSerie
                    {
                        X = (float)item.PMLTotal,
                        Y = (float)item.Get150
                    });
                    series3.Points.Add(new WELTEZO.Chart.General.PointSerie
                    {
                        X = (float)item.PMLTotal,
                        Y = (float)item.Get500
                    });
                }
                chart.Series.Add(series1);
                chart.Series.Add(series2);
                chart.Series.Add(series3);

                chart.Legend.Font = new System.Drawing.Font("Arial", 16);
                chart.Legend.ForeColor = System.Drawing.Color.Black;
                chart.Legend.BackColor = System.Drawing.Color.White;
                chart.Legend.ShadowOffset = 2;
                chart.Legend.BorderWidth = 3;
                chart.Legend.Position = WELTEZO.Chart.Enums.Position.LeftTop;

                chart.Draw();
                // Writes to a separate model stream from the other two charts, so all three images
                // can be kept in memory together.
                if (Path_archivo == null)
                {                    
                    reporteModel.GraficaPML_PQ = new System.IO.MemoryStream();
                    chart.SaveImage(reporteModel.GraficaPML_PQ, WELTEZO.Chart.Enums.ImageType.PNG);                    
                }
                else
                {                    
                    chart.SaveImage(Path_archivo, WELTEZO.Chart.Enums.ImageType.PNG);                 
                }
            }
            catch(Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
            }
        }

        /// <summary>
        /// Same layout as the monetary chart but plots the percentage fields as they are, with no
        /// unit division and no rounding of points or axis values.
        /// </summary>
        public void Grafica_Porcentaje()
        {
            try
            {
                WELTEZO.Chart.ChartWELTEZO chart = new WELTEZO.Chart.ChartWELTEZO
                {
                    Width = 900,
                    Height = 600
                };
                chart.AxisX.Title = "Periodo de Retorno";
                chart.AxisX.AxisFont = new System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Bold);
                chart.AxisX.TickFont = new System.Drawing.Font("Arial", 14);
                chart.AxisX.Min = 0;
                chart.AxisX.Interval = 500;
                chart.AxisX.Max = reporteModel.Pml.Last().Anio;

                // Worked example: first 0.02 and last 0.15 give a gap of 0.13, below 10, so the
                // step is 0.013 and the top becomes 0.163 after the headroom is added.
                double maxmax = Math.Round(reporteModel.Pml.Last().PML_Total_P, 4);
                double maximo = reporteModel.Pml.First().PML_Total_P;
                double Intervalos = 0;
                if (maxmax - maximo < 10)
                    Intervalos = (maxmax - maximo) / 10;
                else
                    Intervalos = (maxmax) / 10;

                maxmax += Intervalos;

                chart.AxisY.Title = "PML (%)";
                chart.AxisY.Format = "P1";
                chart.AxisY.AxisFont = new System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Bold);
                chart.AxisY.TickFont = new System.Drawing.Font("Arial", 14);
                chart.AxisY.Min = 0;
                // Unlike the monetary chart the step is not rounded, since rounding a fractional
                // step like 0.013 would give 0.
                chart.AxisY.Interval = (float)Intervalos;

                chart.AxisY.Max = (float)(maxmax);

                WELTEZO.Chart.General.Series series1 = new WELTEZO.Chart.General.Series();
                series1.Title = "PML Total";
                series1.BorderWidth = 6;
                series1.Color = System.Drawing.Color.Blue;
                series1.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDot;

                WELTEZO.Chart.General.Series series2 = new WELTEZO.Chart.General.Series();
                series2.Title = "PML Retenido";
                series2.BorderWidth = 6;
                series2.Color = System.Drawing.Color.Red;
                series2.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid;

                foreach (var item in reporteModel.Pml)
                {
                    if (item.Anio == 0)
                        continue;

                    series1.Points.Add(new WELTEZO.Chart.General.PointSerie
                    {
                        X = item.Anio,
                        Y = (float)item.PML_Total_P
                    });
                    series2.Points.Add(new WELTEZO.Chart.General.PointSerie
                    {
                        X = item.Anio,
                        Y = (float)item.PML_Retenida_P
                    });
                }
                chart.Series.Add(series1);
                chart.Series.Add(series2);

                chart.Legend.Font = new System.Drawing.Font("Arial", 16);
                chart.Legend.ForeColor = System.Drawing.Color.Black;
                chart.Legend.BackColor = System.Drawing.Color.White;
                chart.Legend.ShadowOffset = 2;
                chart.Legend.BorderWidth = 3;
                chart.Legend.Position = WELTEZO.Chart.Enums.Position.RightBottom;                

                chart.Draw();
                if (Path_archivo == null)
                {                    
                    // Stored on its own model property, separate from the monetary and probability
                    // images.
                    reporteModel.GraficaPML_P = new System.IO.MemoryStream();
                    chart.SaveImage(reporteModel.GraficaPML_P, WELTEZO.Chart.Enums.ImageType.PNG);                    
                }
                else
                {                    
                    chart.SaveImage(Path_archivo, WELTEZO.Chart.Enums.ImageType.PNG);                    
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
            }
        }

        /// <summary>
        /// Returns the value scaled into millions or thousands and sets the matching label, for
        /// example 2,500,000 gives 2.5 with "Millones" and 45,000 gives 45 with "Miles"; values
        /// below 1000 come back unchanged and leave the label as it was.
        /// </summary>
        public double Leyenda(double Maximo, ref string leyenda)
        {
            if (Maximo >= 1000000)
            {
                leyenda = "Millones";
                return Maximo / 1000000;
            }
            else if (Maximo < 999999 && Maximo >= 1000)
            {
                leyenda = "Miles";
                return (Maximo / 1000);
            }
            return Maximo;
        }
    }
}
