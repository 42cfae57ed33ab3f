namespace TFTDisplayEditor_7_inches.DisplayRects
{
    /// <summary>
    /// Keys of the three display models, as held by Properties.Settings.Default.Resolution.
    /// </summary>
    public static class TargetDevices
    {
        public const string TFT28P = "TFT28P";
        public const string TFT43P = "TFT43P";
        public const string TFT70P = "TFT70P";
    }
}
