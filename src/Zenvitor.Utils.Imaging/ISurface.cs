using System;
using System.Drawing;

namespace Zenvitor.Utils.Imaging
{
    /// <summary>
    /// What an output (file, printer, clipboard, share) takes from an editing surface: the image
    /// with everything drawn on it, rendered for export.
    /// </summary>
    public interface ISurface : IDisposable
    {
        /// <summary>A new image the caller owns.</summary>
        Image GetImageForExport();

        string ImageName { get; }
    }
}
