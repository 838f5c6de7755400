/*
 * Three visibility states with explicit values; zero, the default, means unknown.
 */
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight {
	internal enum MONITOR_APP_VISIBILITY { MAV_UNKNOWN = 0, MAV_NO_APP_VISIBLE = 1, MAV_APP_VISIBLE = 2 }
}
