/*
 * Converts values between float and decimal in both directions, through one shared instance that
 * GetInstance creates on its first call and returns on every later call.
 */
using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	internal class DecimalFloatConverter : AbstractBindingConverter<float, decimal>
	{
		private static DecimalFloatConverter uniqueInstance = null;

		/// <summary>
		/// The private constructor leaves GetInstance as the only way to obtain an instance.
		/// </summary>
		private DecimalFloatConverter() { }

		protected override decimal Convert(float o)
		{
			return System.Convert.ToDecimal(o);
		}

		protected override float Convert(decimal o)
		{
			return System.Convert.ToSingle(o);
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
