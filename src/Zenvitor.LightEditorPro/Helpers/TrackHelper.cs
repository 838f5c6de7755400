/*
 * Packs timeline items end to end from position zero, keeping their current left-to-right order.
 */
using System.Collections.Generic;
using System.Linq;
using Zenvitor.Media.Editing.Model;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class TrackHelper
    {
        public static void Layout(List<VideoItem> trackItems)
        {
            double offset = 0;
            // OrderBy is stable, so items with equal TrackLeft keep their list order. For example,
            // (left 50, width 10) and (left 5, width 20) become lefts 20 and 0, and the list
            // itself is not reordered.
            trackItems.OrderBy(p => p.TrackLeft).ToList().ForEach(
                trackitem =>
                {
                    trackitem.TrackLeft = offset;
                    offset += trackitem.TrackWidth;
                }
            );
        }
    }
}
