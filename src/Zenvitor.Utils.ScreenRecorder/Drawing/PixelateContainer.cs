/*
 * A filter container whose only filter is a PixelizationFilter and which may not draw outside the
 * canvas. Initialize sets this up in both constructors and again after deserialization, clearing
 * any filters first.
 */
using System;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Runtime.Serialization;

using Zenvitor.Utils.ScreenRecorder.Imaging;

namespace  Zenvitor.Utils.ScreenRecorder.Drawing
{
	[Serializable]
	public class PixelateContainer : FilterContainer {
		public PixelateContainer() {
			Initialize();
		}
		
		public PixelateContainer(Surface parent) : base(parent){
			Initialize();
		}

		[OnDeserialized]
		private void OnDeserialized(StreamingContext context){
			Initialize();
		}
		
		private void Initialize() {
			CanDrawOutsideCanvas = false;
			Filters.Clear();
			AddFilter(new PixelizationFilter(this));
		}
	}
}
