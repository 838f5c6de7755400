/*
 * Declares the edit tools as an enum, the contract a host offers drawn elements (adding and
 * removing with an undo flag, an element lock, undo and redo state, screen coordinate mapping) and
 * a memento type for undo.
 */
using System;
using System.Drawing;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
	public enum EditMode
	{
		None,
		Line,
		Rectangle,
		Highlighter,
		Text,
		Brush,
		Arrow,
		Ellipse
	}


	public interface IEditElementParent
	{
		event EventHandler EditModeChanged;
		bool ElementLock { get; }
		bool CanUndo { get; }
		bool CanRedo { get; }
		Rectangle EditRegion { get; }
		Rectangle ControlRegion { get; }
		void UpdateShow();
		void SetElementLock(EditElement lockingElement);
		void CancelElementLock();
		void AddElement(EditElement element, bool canUndo);
		void RemoveElement(EditElement element, bool canUndo);
		void RemoveAllElements(bool canUndo);
		void MakeUndoable(IEditMemto memto);
		void ClearUndoRedoState();
		Point PointToScreen(Point pt);
	}

	public interface IEditMemto
	{
		/// <summary>
		/// Returns another memento instead of nothing.
		/// </summary>
		IEditMemto Restore();
	}
}
