/*
 * A mutable value type holding hue, saturation and value as three doubles, with no range checks.
 */
namespace Zenvitor.LightEditorPro.Controls
{
    internal struct HsvColor
    {
        public double H;
        public double S;
        public double V;

        public HsvColor(double h, double s, double v)
        {
            H = h;
            S = s;
            V = v;
        }
    }
}
