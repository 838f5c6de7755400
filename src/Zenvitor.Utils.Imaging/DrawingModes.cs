namespace Zenvitor.Utils.Imaging
{
    /// <summary>
    /// The tool a surface draws with. Dismissed is what the toolbar sets when its checked tool is
    /// clicked again; it is the same value as None, so the surface is back in its no-tool state
    /// (canvas can be dragged, field changes are ignored).
    /// </summary>
    public enum DrawingModes
    {
        None,
        Dismissed = None,
        Rectangle,
        Ellipse,
        Line,
        Arrow,
        CurveArrow,
        Brush,
        Highlight,
        Freelight,
        Text,
        Steganography,
        SmoothBlur,
        QuickBlur,
        SmoothMosaic,
        QuickMosaic,
        SmoothEraser,
        QuickEraser,
        GDIEffectBlur,
        GDIEffectHoly,
        EditTools_Cursor,
        EditTools_Cutout,
        EditTools_CutoutColor,
        EditTools_CutoutCursor,
        EditTools_CutoutText
    }

    /// <summary>
    /// EDIT draws for the screen (selection borders, hover state); EXPORT draws only what goes
    /// into the saved image. The upper- and mixed-case names are the same values.
    /// </summary>
    public enum RenderMode
    {
        EDIT,
        EXPORT,
        Edit = EDIT,
        Export = EXPORT
    }

    public class SurfaceDrawingModeEventArgs : System.EventArgs
    {
        public DrawingModes DrawingMode { get; set; }
    }

    public delegate void SurfaceDrawingModeEventHandler(object sender, SurfaceDrawingModeEventArgs eventArgs);
}
