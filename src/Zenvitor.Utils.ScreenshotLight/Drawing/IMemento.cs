/*
 * Disposable saved-state contract whose Restore yields another memento and whose Merge reports
 * success.
 */
using System;

namespace Zenvitor.Utils.ScreenshotLight.Drawing {
	internal interface IMemento : IDisposable {
		IMemento Restore();

		bool Merge(IMemento other);
	}
}
