/*
 * Non-generic ImageComboBox over object items, drawing the design-mode background only for this
 * exact type.
 */
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class ImageComboBox : ImageComboBox<object>
    {
        protected override bool CanDrawBackgroundDesignMode()
        {
            return GetType() == typeof(ImageComboBox);
        }
    }
}
