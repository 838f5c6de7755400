using System.Drawing;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
	/// <summary>
	/// The IFilter interface describes a custom filter (like pixelate, blur etc)
	/// </summary>
	interface IFilter : INotifyPropertyChanged, IFieldHolder
	{
		bool Invert { get; set; }
		DrawableContainer Parent { get; set; }
		DrawableContainer GetParent();
		/// <summary>
		/// Applies the filter to bmp within rect, drawing through the given graphics object.
		/// </summary>
		void Apply(Graphics graphics, Bitmap bmp, Rectangle rect, Zenvitor.Utils.Imaging.RenderMode renderMode);
	}
}
