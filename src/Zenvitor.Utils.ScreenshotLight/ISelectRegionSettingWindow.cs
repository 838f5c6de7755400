/*
 * Contract for a window exposing a settable selected rectangle, a read-only ratio-lock flag and a
 * settable even-values flag, plus placement properties and parameterless events for region, lock,
 * button and custom-selection changes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight {
	public interface ISelectRegionSettingWindow {
		Rectangle SelectedRegion {
			get;
			set;
		}

		bool IsLockedRatio {
			get;
		}

		bool EvenValueOnly {
			get;
			set;
		}

		void Close();
		void Show();

		Form OwnerForm {
			get;
			set;
		}

		bool Visible {
			get;
			set;
		}

		int WindowWidth {
			get;
		}

		int WindowHeight {
			get;
		}

		Point WindowLocation {
			get;
			set;
		}

		event Action SelectedRegionChanged;
		event Action IsLockedRatioChanged;
		event Action CloseButtonClicked;
		event Action OkButtonClicked;
		event Action CustomSelected;
	}
}
