/*
 * Lists the visual states a control can be in: normal, hover, pressed and focused, with fixed
 * values from zero to three.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Image = System.Drawing.Image;
using Point = System.Drawing.Point;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle
{
    internal enum ControlState
    {
        Normal = 0,
        Hover = 1,
        Pressed = 2,
        Focused = 3
    }
}
