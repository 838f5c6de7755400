using System;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    /// <summary>The drawing tool of the on-screen editing board.</summary>
    public enum EditMode
    {
        None,
        Line,
        Rectangle,
        Highlighter,
        Text,
        Brush,
        Arrow,
        Ellipse,
        Index,
        Clear,
    }

    /// <summary>The board that holds the edit elements (RecEditBoard) and keeps their undo history.</summary>
    public interface IEditElementParent
    {
        event EventHandler EditModeChanged;
        bool ElementLock { get; }
        bool CanUndo { get; }
        bool CanRedo { get; }
        Rect EditRegion { get; }
        Rect ControlRegion { get; }
        /// <summary>
        /// Paired with CancelElementLock; ElementLock reports whether a lock is currently set.
        /// </summary>
        void SetElementLock(EditElement lockingElement);
        void CancelElementLock();
        /// <summary>
        /// canUndo selects whether this change can later be undone.
        /// </summary>
        void AddElement(EditElement element, bool canUndo);
        void RemoveElement(EditElement element, bool canUndo);
        void RemoveAllElements(bool canUndo);
        void MakeUndoable(IEditMemto memto);
        void ClearUndoRedoState();
        Point PointToScreen(Point pt);
    }

    /// <summary>One step of the undo history; Restore undoes it and gives the step that redoes it.</summary>
    public interface IEditMemto
    {
        IEditMemto Restore();
    }
}
