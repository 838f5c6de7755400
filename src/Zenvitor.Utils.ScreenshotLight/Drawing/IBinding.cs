/*
 * Declares a field-change callback signature and two single-method contracts, one converting a
 * bound value and one validating it.
 */
using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing {
	internal delegate void FieldChangedEventHandler(object sender, FieldChangedEventArgs e);

	internal interface IBindingConverter {
		object Convert(object o);
	}

	internal interface IBindingValidator {
		bool Validate(object o);
	}
}
