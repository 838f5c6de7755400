using System;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
	/// <summary>
	/// This interface makes it possible to restore the previous state of the changed field of this container
	/// It can also extend the current memento with another one, if possible.
	/// </summary>
	public interface IMemento : IDisposable
	{
		/// <summary>
		/// Restores the saved state and returns a memento that reverses this restore, which redo
		/// relies on.
		/// </summary>
		IMemento Restore();

		/// <summary>
		/// Merges with another memento, if possible.
		/// Necessary for smooth drawing (not generating too many mementos on mouse move)
		/// </summary>
		bool Merge(IMemento other);
	}
}
