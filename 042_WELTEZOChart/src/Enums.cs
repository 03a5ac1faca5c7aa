namespace WELTEZO.Chart.Enums
{
    /// <summary>
    /// Where the legend box sits inside the plot area.
    /// </summary>
    public enum Position
    {
        LeftTop,
        RightBottom,
        BottomCenter
    }

    /// <summary>
    /// Image format of ChartWELTEZO.SaveImage. Png is the same format under the other spelling
    /// that callers use.
    /// </summary>
    public enum ImageType
    {
        PNG,
        Png = PNG
    }
}
