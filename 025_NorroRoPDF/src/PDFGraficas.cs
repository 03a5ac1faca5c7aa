/*
 * Renders a fixed-size PNG chart of return period against currency amounts and returns its bytes.
 * A private helper scales a maximum value into thousands or millions and sets a matching label.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using WELTEZO.Chart;
using WELTEZO.Chart.Enums;
using WELTEZO.Chart.General;

namespace NorroRo.PDF
{
    public class PDFGraficas
    {
        /// <summary>
        /// Returns null instead of throwing when rendering fails, after writing the message and
        /// stack trace to the console, so callers must check for null.
        /// </summary>
        public byte[] Grafica()
        {
            try
            {
                ChartWELTEZO ChartResult = new ChartWELTEZO
                {
                    Width = 900,
                    Height = 600
                };
                ChartResult.AxisX.Title = "Periodo de Retorno";
                ChartResult.AxisX.AxisFont = new Font("Arial", 16, FontStyle.Bold);
                ChartResult.AxisX.TickFont = new Font("Arial", 14);
                // Min 0 to Max 4500 with a step of 500 gives ten tick labels, 0 through 4500.
                ChartResult.AxisX.Min = 0;                
                ChartResult.AxisX.Interval = 500;
                ChartResult.AxisX.Max = 4500;

                // C0 shows amounts as currency with no decimals, in the current culture.
                ChartResult.AxisY.Format = "C0";
                ChartResult.AxisY.AxisFont = new Font("Arial", 16, FontStyle.Bold);
                ChartResult.AxisY.TickFont = new Font("Arial", 14);
                ChartResult.AxisY.Min = 0;

                var pmlTotal = new Series
                {
                    Title = "PML Total",
                    BorderWidth = 6,
                    Color = Color.Blue,
                    DashStyle = DashStyle.DashDot
                };

                var pmlRetenido = new Series
                {
                    Title = "PML Retenido",
                    BorderWidth = 6,
                    Color = Color.Blue,
                    DashStyle = DashStyle.DashDot
                };

                ChartResult.Series.Add(pmlTotal);
                ChartResult.Series.Add(pmlRetenido);

                ChartResult.Legend.Font = new Font("Arial", 16);
                ChartResult.Legend.ForeColor = Color.Black;
                ChartResult.Legend.BackColor = Color.White;
                ChartResult.Legend.ShadowOffset = 2;
                ChartResult.Legend.BorderWidth = 3;
                ChartResult.Legend.Position = Position.BottomCenter;

                // ToArray copies the whole buffer whatever the stream position is, so no rewind is
                // needed after SaveImage.
                MemoryStream ms = new MemoryStream();
                ChartResult.SaveImage(ms, ImageType.Png);

                return ms.ToArray();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Divides Maximo into a readable unit and writes the unit name into leyenda. Example:
        /// 2,500,000 gives 2.5 and Millones, 45,000 gives 45 and Miles, and 500 gives 0 and leaves
        /// leyenda as the caller passed it.
        /// </summary>
        private double Leyenda(double Maximo, ref string leyenda)
        {
            if (Maximo >= 1000000)
            {
                leyenda = "Millones";
                return Maximo / 1000000;
            }
            else if (Maximo < 999999 && Maximo >= 1000)
            {
                leyenda = "Miles";
                return Maximo / 1000d;
            }
            else 
                return 0;

        }
    }
}
