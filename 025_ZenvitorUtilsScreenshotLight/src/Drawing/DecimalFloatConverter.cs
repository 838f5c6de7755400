using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	internal class DecimalFloatConverter : AbstractBindingConverter<float, decimal>
	{
		private static DecimalFloatConverter uniqueInstance = null;

		private DecimalFloatConverter() { }

		protected override decimal Convert(float o)
		{
			return System.Convert.ToDecimal(o);
		}

		protected override float Convert(decimal o)
		{
			// Goes through Int16, so the value is rounded half to even (2.5m gives 2f), and
			// anything outside -32768..32767 throws.
			return System.Convert.ToInt16(o);
		}

		public static DecimalFloatConverter GetInstance()
		{
			if (uniqueInstance == null) {
				uniqueInstance = new DecimalFloatConverter();
			}
			return uniqueInstance;
		}
	}
}
