/*
 * Lazily created singleton converter between int and float. The cast to int truncates toward zero:
 * 2.9f gives 2, and -2.9f gives -2.
 */
using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	internal class FloatIntConverter : AbstractBindingConverter<int, float>
	{
		private static FloatIntConverter uniqueInstance = null;

		private FloatIntConverter() { }

		protected override float Convert(int o)
		{
			return o;
		}

		protected override int Convert(float o)
		{
			return (int)o;
		}

		public static FloatIntConverter GetInstance()
		{
			if (uniqueInstance == null) {
				uniqueInstance = new FloatIntConverter();
			}
			return uniqueInstance;
		}
	}
}
