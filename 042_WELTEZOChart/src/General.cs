using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using WELTEZO.Chart.Enums;

namespace WELTEZO.Chart.General
{
    /// <summary>
    /// One point of a series, in axis units.
    /// </summary>
    public class PointSerie
    {
        public float X { get; set; }
        public float Y { get; set; }
    }

    /// <summary>
    /// A line drawn through its points in the order they were added.
    /// </summary>
    public class Series
    {
        public string Title { get; set; }
        public int BorderWidth { get; set; } = 1;
        public Color Color { get; set; } = Color.Black;
        public DashStyle DashStyle { get; set; } = DashStyle.Solid;
        public List<PointSerie> Points { get; } = new List<PointSerie>();
    }

    /// <summary>
    /// An axis from Min to Max with a tick and label every Interval; Format is the numeric format
    /// of the tick labels (e.g. "C0", "P1").
    /// </summary>
    public class Axis
    {
        public string Title { get; set; }
        public Font AxisFont { get; set; } = new Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold);
        public Font TickFont { get; set; } = new Font(FontFamily.GenericSansSerif, 10);
        public float Min { get; set; }
        public float Max { get; set; } = 10;
        public float Interval { get; set; }
        public string Format { get; set; }
    }

    /// <summary>
    /// The box that names each series with a sample of its line.
    /// </summary>
    public class Legend
    {
        public Font Font { get; set; } = new Font(FontFamily.GenericSansSerif, 10);
        public Color ForeColor { get; set; } = Color.Black;
        public Color BackColor { get; set; } = Color.White;
        public int ShadowOffset { get; set; }
        public int BorderWidth { get; set; } = 1;
        public Position Position { get; set; } = Position.RightBottom;
    }
}
