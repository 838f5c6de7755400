using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight.BaseForms {
	/// <summary>
	///     窗口阴影样式
	/// </summary>
	internal enum FormShadowStyle { RoundGray, RectGray, RectBlue, None }
}
