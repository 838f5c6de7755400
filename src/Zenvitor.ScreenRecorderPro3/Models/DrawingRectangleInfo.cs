using System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// Pairs a label with a rectangle; ToString returns the label so list controls show it.
    /// </summary>
    class DrawingRectangleInfo
    {
        public string Desc { get; private set; }
        public Rectangle DrawingRectangle { get; private set; }

        public DrawingRectangleInfo(string desc, Rectangle rectangle)
        {
            Desc = desc;
            DrawingRectangle = rectangle;
        }

        public override string ToString()
        {
            return Desc;
        }
    }
}
