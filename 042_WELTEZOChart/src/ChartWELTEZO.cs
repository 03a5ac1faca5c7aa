/*
 * Renders a line chart into a bitmap with System.Drawing and writes it out as PNG. Draw sizes the
 * plot area from the fonts and tick labels of both axes, then draws the grid lines and tick labels
 * from Marcas, the axes and their titles, the series clipped to the plot area, and the legend
 * last. MapeaX and MapeaY turn data values into pixels from each axis's Min and Max, so all
 * drawing steps share one area rectangle. The image stays in a field between calls, and SaveImage
 * draws only when no image exists yet, so property changes made after a Draw need another Draw
 * before saving.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using WELTEZO.Chart.Enums;
using WELTEZO.Chart.General;

namespace WELTEZO.Chart
{
    /// <summary>
    /// A line chart of Width x Height pixels: Draw renders the axes, the series and the legend
    /// into an image, SaveImage writes it as PNG (drawing it first when Draw was not called).
    /// </summary>
    public class ChartWELTEZO
    {
        /// <summary>
        /// Owned by the chart: each Draw disposes the previous bitmap before replacing it.
        /// </summary>
        private Bitmap imagen;

        public int Width { get; set; } = 600;
        public int Height { get; set; } = 400;
        public Axis AxisX { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
        public List<Series> Series { get; } = new List<Series>();
        public Legend Legend { get; } = new Legend();

        public void Draw()
        {
            imagen?.Dispose();
            imagen = new Bitmap(Width, Height);
            using (Graphics g = Graphics.FromImage(imagen))
            {
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                g.Clear(Color.White);

                // Room for the tick labels and the axis titles on the left and at the bottom.
                float izquierda = 40 + AxisY.AxisFont.GetHeight(g) + Math.Max(MedidaEtiquetas(g, AxisY).Width, 20);
                // The bottom margin holds one line of tick labels, the X title and 20 px.
                float abajo = 20 + AxisX.AxisFont.GetHeight(g) + AxisX.TickFont.GetHeight(g);
                // Plot area with 20 px at the top and 30 px at the right; e.g. a 600x400 chart
                // with izquierda 100 and abajo 50 gets a 470 x 330 area starting at (100, 20).
                RectangleF area = new RectangleF(izquierda, 20, Width - izquierda - 30, Height - abajo - 20);

                using (Pen ejes = new Pen(Color.Black, 2))
                using (Pen rejilla = new Pen(Color.LightGray, 1))
                using (Brush texto = new SolidBrush(Color.Black))
                {
                    // Grid lines go down before the axes, so the black axis lines cover the gray
                    // lines drawn at Min.
                    foreach (float x in Marcas(AxisX))
                    {
                        float px = MapeaX(x, area);
                        g.DrawLine(rejilla, px, area.Top, px, area.Bottom);
                        string etiqueta = Etiqueta(x, AxisX);
                        SizeF medida = g.MeasureString(etiqueta, AxisX.TickFont);
                        g.DrawString(etiqueta, AxisX.TickFont, texto, px - medida.Width / 2, area.Bottom + 4);
                    }
                    foreach (float y in Marcas(AxisY))
                    {
                        float py = MapeaY(y, area);
                        g.DrawLine(rejilla, area.Left, py, area.Right, py);
                        string etiqueta = Etiqueta(y, AxisY);
                        SizeF medida = g.MeasureString(etiqueta, AxisY.TickFont);
                        // Y labels end 4 px left of the area and are centred vertically on their
                        // tick.
                        g.DrawString(etiqueta, AxisY.TickFont, texto, area.Left - medida.Width - 4, py - medida.Height / 2);
                    }
                    g.DrawLine(ejes, area.Left, area.Bottom, area.Right, area.Bottom);
                    g.DrawLine(ejes, area.Left, area.Top, area.Left, area.Bottom);

                    if (!string.IsNullOrEmpty(AxisX.Title))
                    {
                        SizeF medida = g.MeasureString(AxisX.Title, AxisX.AxisFont);
                        g.DrawString(AxisX.Title, AxisX.AxisFont, texto, area.Left + (area.Width - medida.Width) / 2, Height - medida.Height - 4);
                    }
                    if (!string.IsNullOrEmpty(AxisY.Title))
                    {
                        SizeF medida = g.MeasureString(AxisY.Title, AxisY.AxisFont);
                        var estado = g.Save();
                        // After the -90 degree rotation the text runs upwards from the origin, so
                        // moving the origin to the area's middle plus half the text width centres
                        // the title along the Y axis; Save and Restore undo the transform.
                        g.TranslateTransform(4, area.Top + (area.Height + medida.Width) / 2);
                        g.RotateTransform(-90);
                        g.DrawString(AxisY.Title, AxisY.AxisFont, texto, 0, 0);
                        g.Restore(estado);
                    }
                }

                // The clip keeps points outside Min..Max from drawing over the labels and margins;
                // the previous clip is restored before the legend.
                var recorte = g.Clip;
                g.SetClip(area);
                // DrawLines needs at least two points, so series with zero or one point are
                // skipped here, though they still get a legend row.
                foreach (Series serie in Series.Where(s => s.Points.Count > 1))
                {
                    using (Pen pluma = new Pen(serie.Color, serie.BorderWidth) { DashStyle = serie.DashStyle })
                    {
                        g.DrawLines(pluma, serie.Points.Select(p => new PointF(MapeaX(p.X, area), MapeaY(p.Y, area))).ToArray());
                    }
                }
                g.Clip = recorte;

                DibujaLeyenda(g, area);
            }
        }

        public void SaveImage(Stream stream, ImageType imageType)
        {
            if (imagen == null) Draw();
            imagen.Save(stream, ImageFormat.Png);
        }

        public void SaveImage(string path, ImageType imageType)
        {
            if (imagen == null) Draw();
            imagen.Save(path, ImageFormat.Png);
        }

        private void DibujaLeyenda(Graphics g, RectangleF area)
        {
            // Without series no legend box is drawn.
            if (Series.Count == 0) return;
            const float muestra = 40, margen = 8;
            float alto = Legend.Font.GetHeight(g);
            // Width is the widest title plus the 40 px line sample and three 8 px margins (left,
            // between sample and text, right); height is one row of font height plus 4 px per
            // series plus top and bottom margins.
            float ancho = Series.Max(s => g.MeasureString(s.Title ?? "", Legend.Font).Width) + muestra + 3 * margen;
            float altoCaja = Series.Count * (alto + 4) + 2 * margen;

            float x, y;
            // Any position other than LeftTop and BottomCenter puts the box at the bottom right
            // inside the plot area.
            switch (Legend.Position)
            {
                case Position.LeftTop:
                    x = area.Left + margen; y = area.Top + margen; break;
                case Position.BottomCenter:
                    x = area.Left + (area.Width - ancho) / 2; y = area.Bottom - altoCaja - margen; break;
                default:
                    x = area.Right - ancho - margen; y = area.Bottom - altoCaja - margen; break;
            }
            RectangleF caja = new RectangleF(x, y, ancho, altoCaja);
            // The shadow is filled first and offset down and right, so the box covers all of it
            // but the offset strip.
            if (Legend.ShadowOffset > 0)
            {
                using (Brush sombra = new SolidBrush(Color.FromArgb(128, Color.Gray)))
                    g.FillRectangle(sombra, caja.X + Legend.ShadowOffset, caja.Y + Legend.ShadowOffset, caja.Width, caja.Height);
            }
            using (Brush fondo = new SolidBrush(Legend.BackColor))
                g.FillRectangle(fondo, caja);
            if (Legend.BorderWidth > 0)
            {
                using (Pen borde = new Pen(Legend.ForeColor, Legend.BorderWidth))
                    g.DrawRectangle(borde, caja.X, caja.Y, caja.Width, caja.Height);
            }
            using (Brush texto = new SolidBrush(Legend.ForeColor))
            {
                float fila = caja.Y + margen;
                foreach (Series serie in Series)
                {
                    using (Pen pluma = new Pen(serie.Color, serie.BorderWidth) { DashStyle = serie.DashStyle })
                        g.DrawLine(pluma, caja.X + margen, fila + alto / 2, caja.X + margen + muestra, fila + alto / 2);
                    g.DrawString(serie.Title ?? "", Legend.Font, texto, caja.X + 2 * margen + muestra, fila);
                    fila += alto + 4;
                }
            }
        }

        /// <summary>
        /// Tick values from Min to Max every Interval; without a usable interval the axis gets ten
        /// steps.
        /// </summary>
        private static IEnumerable<float> Marcas(Axis eje)
        {
            float rango = eje.Max - eje.Min;
            // A zero or negative range gives no ticks, hence no grid lines or labels on that axis.
            if (rango <= 0) yield break;
            float paso = eje.Interval > 0 ? eje.Interval : rango / 10;
            // The 1e-4 tolerance keeps a float quotient that lands just below a whole number from
            // losing the last tick; e.g. Min 0, Max 100, Interval 25 gives pasos 4 and ticks 0,
            // 25, 50, 75, 100.
            int pasos = (int)Math.Floor(rango / paso + 1e-4);
            for (int i = 0; i <= pasos; i++)
                yield return eje.Min + i * paso;
        }

        private SizeF MedidaEtiquetas(Graphics g, Axis eje)
        {
            // Returns the size of the widest tick label, or empty when the axis has no ticks, in
            // which case Draw falls back to 20 px.
            SizeF mayor = SizeF.Empty;
            foreach (float v in Marcas(eje))
            {
                SizeF medida = g.MeasureString(Etiqueta(v, eje), eje.TickFont);
                if (medida.Width > mayor.Width) mayor = medida;
            }
            return mayor;
        }

        private static string Etiqueta(float valor, Axis eje)
        {
            // Without a Format the value uses the general "G" format of the current culture.
            return string.IsNullOrEmpty(eje.Format) ? valor.ToString("G") : valor.ToString(eje.Format);
        }

        private float MapeaX(float x, RectangleF area)
        {
            float rango = AxisX.Max - AxisX.Min;
            // A zero range maps every value to the left edge instead of dividing by zero.
            return area.Left + (rango == 0 ? 0 : (x - AxisX.Min) / rango * area.Width);
        }

        private float MapeaY(float y, RectangleF area)
        {
            float rango = AxisY.Max - AxisY.Min;
            // Pixel Y grows downwards, so Min maps to area.Bottom and Max to area.Top.
            return area.Bottom - (rango == 0 ? 0 : (y - AxisY.Min) / rango * area.Height);
        }
    }
}
