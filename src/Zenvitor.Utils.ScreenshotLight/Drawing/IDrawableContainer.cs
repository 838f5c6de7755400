using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing {
	/// <summary>
	/// What a surface and its element list need of one drawn element.
	/// </summary>
	internal interface IDrawableContainer : INotifyPropertyChanged, IDisposable {
		bool Selected { get; set; }
		EditStatus Status { get; set; }
		Rectangle Bounds { get; }
		Rectangle DrawingBounds { get; }
		bool HasFilters { get; }
		bool ClickableAt(int x, int y);
		void DrawContent(Graphics graphics, Bitmap bmp, RenderMode renderMode, Rectangle clipRectangle);
		void MoveBy(int dx, int dy);
		bool MoveOnSpecialPoint(Point pt);
		void Invalidate();
		void OnMouseDown(MouseEventArgs e);
		void OnMouseUp(MouseEventArgs e);
	}

	internal interface ITextContainer {
		string Text { get; set; }
		void ChangeText(string newText, bool allowUndoable);
	}

	internal enum EditStatus { IDLE, DRAWING, MOVING }

	internal enum SurfaceMessageType {
		ImageChanged,
		ImageRectChanged,
		CanvasChanged,
		CanvasBeginDrag,
		CanvasEndDrag,
		ClearCanvasCapture,
		CloseCaptureQuickMenu,
		DoubleClickOnCanvasCapture,
		DoubleClickOutsideCanvasCapture,
		SelectedPartChanged
	}

	/// <summary>
	/// Which side or corner of the canvas a sizing dot drags.
	/// </summary>
	internal enum CorpDirection { None, Left, Right, Up, Down, LeftUp, RightUp, LeftDown, RightDown }

	/// <summary>
	/// Line ends. The freehand and the bezier tools spell them differently; both spellings are the
	/// same values, as both store into the one HEADEND_STYLE field.
	/// </summary>
	internal enum HeadEndStyle {
		None, StartHeadArrow, EndHeadArrow, TwoHeadArrows, StartHeadDots, EndHeadDots, TwoHeadDots,
		NONE = None, ARROW_BEGIN = StartHeadArrow, ARROW_END = EndHeadArrow, ARROW_BOTH = TwoHeadArrows,
		DOT_BEGIN = StartHeadDots, DOT_END = EndHeadDots, DOT_BOTH = TwoHeadDots
	}

	internal class SurfaceMessageEventArgs : EventArgs {
		public SurfaceMessageType MessageType { get; set; }
		public string Message { get; set; }
	}

	internal delegate void SurfaceMessageEventHandler(object sender, SurfaceMessageEventArgs e);
}
