using System;
using System.IO;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Helpers
{
    partial class DisplaySystemFontFamily
    {
        /// <summary>Adds the fonts shipped with the editor (the Fonts folder beside it) to the list.</summary>
        private void AddFontFamilies()
        {
            var dir = Path.Combine(App.RootDir, "Fonts");
            if (!Directory.Exists(dir)) return;
            try
            {
                foreach (var fontFamily in Fonts.GetFontFamilies(new Uri(dir + Path.DirectorySeparatorChar)))
                    fontFamilies.Add(fontFamily);
            }
            catch (Exception ex)
            {
                log.Error("Error while adding the editor's fonts.", ex);
            }
        }
    }
}
