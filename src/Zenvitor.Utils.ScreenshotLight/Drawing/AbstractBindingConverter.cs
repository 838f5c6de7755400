using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// Base for converters between two value types used in bindings.
	/// </summary>
	internal abstract class AbstractBindingConverter<T1, T2> : IBindingConverter
	{
		protected abstract T2 Convert(T1 o);

		protected abstract T1 Convert(T2 o);

		public AbstractBindingConverter() { }

		/// <summary>
		/// The runtime type picks the direction: a T1 becomes a T2 and a T2 becomes a T1. Null
		/// passes through, and any other type throws.
		/// </summary>
		public object Convert(object o)
		{
			if (o == null) {
				return null;
			}
			if (o is T1) {
				return Convert((T1)o);
			}
			if (o is T2) {
				return Convert((T2)o);
			}
			throw new ArgumentException("Cannot handle argument of type " + o.GetType());
		}
	}
}
