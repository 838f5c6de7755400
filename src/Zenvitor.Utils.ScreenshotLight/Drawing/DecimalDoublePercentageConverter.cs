/*
 * Lazily created singleton converter between a double fraction and a decimal percentage. For
 * example, 0.25 becomes 25m and 25m becomes 0.25.
 */
using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	internal class DecimalDoublePercentageConverter : AbstractBindingConverter<double, decimal>
	{
		private static DecimalDoublePercentageConverter uniqueInstance = null;

		private DecimalDoublePercentageConverter() { }

		protected override decimal Convert(double o)
		{
			return System.Convert.ToDecimal(o) * 100;
		}

		protected override double Convert(decimal o)
		{
			return System.Convert.ToDouble(o) / 100;
		}

		public static DecimalDoublePercentageConverter GetInstance()
		{
			if (uniqueInstance == null) {
				uniqueInstance = new DecimalDoublePercentageConverter();
			}
			return uniqueInstance;
		}
	}
}
