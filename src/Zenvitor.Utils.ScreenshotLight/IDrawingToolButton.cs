namespace Zenvitor.Utils.ScreenshotLight {
	/// <summary>
	///  Special Capture Shape
	/// </summary>
	internal enum SpecialCaptureShape { None, SimpleRect, RoundedRect, Ellipse, Triangle, Diamond }

	/// <summary>
	/// Names which axis, X or Y, a scale value applies to.
	/// </summary>
	internal enum ScaleXY { X, Y }
}
