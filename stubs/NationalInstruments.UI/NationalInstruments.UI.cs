// Stand-in for NI Measurement Studio's NationalInstruments.UI (commercial, not served by any
// registry): only the two types that Storage uses. Storage keeps the cursor crosshair mode as an
// int and a plot's LineStyle (never serialized) defaulting to Solid.
namespace NationalInstruments.UI
{
    public enum CursorCrosshairMode { None, FullSize, Custom }

    public sealed class LineStyle
    {
        public static LineStyle Solid { get; } = new LineStyle();
    }
}
