/*
 * Lazily created singleton converter between float and string. An unparsable string yields 0, and
 * a float becomes the text of its truncated integer, so 3.7f gives "3".
 */
using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	internal class StringFloatConverter : AbstractBindingConverter<float, string>
	{
		private static StringFloatConverter uniqueInstance = null;

		private StringFloatConverter() { }

		protected override float Convert(string o)
		{
			float value = 0;
			float.TryParse(o, out value);
			return value;
		}

		protected override string Convert(float o)
		{
			return ((int)o).ToString();
		}

		public static StringFloatConverter GetInstance()
		{
			if (uniqueInstance == null) {
				uniqueInstance = new StringFloatConverter();
			}
			return uniqueInstance;
		}
	}
}
