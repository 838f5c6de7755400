using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Xunit;
using Zenvitor.Utils.ScreenshotLight.Controls;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight.Tests
{
    public class QuickEditToolbarTests
    {
        private static QuickEditToolbarButton Button(QuickEditDrawTool bar, string name)
        {
            return (QuickEditToolbarButton)typeof(QuickEditDrawTool).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(bar);
        }

        /// <summary>The area highlighter, then the line tool: the line's width is shown checked.</summary>
        [Fact]
        public void LineToolAfterAreaHighlight_ShowsItsWidth()
        {
            var image = new Bitmap(300, 200);
            using (var g = Graphics.FromImage(image)) g.Clear(Color.White);
            using (var surface = new CaptureSurface(image))
            using (var form = new CaptureForm(surface, false))
            {
                form.Show();
                form.SelectCanvas(new Rectangle(20, 20, 240, 150));
                Application.DoEvents();
                QuickEditDrawTool bar = form.Toolbar;
                Button(bar, "btnHighlighter").PerformClick();
                Button(bar, "btnSelectOr").PerformClick();
                Button(bar, "btnLine").PerformClick();

                Assert.True(Button(bar, "btnThin").Checked || Button(bar, "btnMiddle").Checked || Button(bar, "btnThick").Checked);
            }
        }
    }
}
