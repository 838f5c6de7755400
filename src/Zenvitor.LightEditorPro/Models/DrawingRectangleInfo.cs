/*
 * Pairs a description with a drawing rectangle; ToString returns only the description, so a list
 * control that shows items by ToString displays that text.
 */
namespace Zenvitor.LightEditorPro.Models
{
    class DrawingRectangleInfo
    {
        public string Desc { get; private set; }
        public System.Drawing.Rectangle DrawingRectangle { get; private set; }
        public DrawingRectangleInfo(string desc, System.Drawing.Rectangle rectangle)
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
