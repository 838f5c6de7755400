/*
 * Holds four integer edges, left, top, right and bottom, with no behaviour.
 */
namespace Zenvitor.Media.Editing
{
    public struct SubtitleSize
    {
        public int Left { get; set; }

        public int Top { get; set; }

        public int Right { get; set; }

        public int Bottom { get; set; }
    }
}
