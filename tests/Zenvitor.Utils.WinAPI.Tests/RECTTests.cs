using System.Drawing;
using Xunit;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.WinAPI.Tests
{
    public class RECTTests
    {
        [Fact]
        public void EdgesGiveWindowRectangle()
        {
            // A maximised window's frame reaches past the screen: left and top are negative.
            RECT rect = new RECT { Left = -8, Top = -8, Right = 1928, Bottom = 1048 };

            Assert.Equal(new Rectangle(-8, -8, 1936, 1056), new Rectangle(rect.Location, rect.Size));
            Assert.Equal(new Rectangle(-8, -8, 1936, 1056), rect.ToRectangle());
        }
    }
}
