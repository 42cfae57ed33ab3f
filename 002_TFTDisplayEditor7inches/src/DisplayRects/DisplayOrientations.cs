namespace TFTDisplayEditor_7_inches.DisplayRects
{
    /// <summary>
    /// Orientation index of the per-orientation defaults: 0 horizontal, 1 vertical.
    /// </summary>
    public enum DisplayOrientations
    {
        Horizontal = 0,
        Vertical = 1
    }
}
