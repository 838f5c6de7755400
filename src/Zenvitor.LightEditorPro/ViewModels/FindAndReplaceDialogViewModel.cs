/*
 * Drives a find-and-replace dialog over the subtitles of a TranslateInfo. Search builds an ordered
 * list of every occurrence of the trimmed text, and RefreshCurrent, FindUp and FindDown move a
 * 1-based cursor through that list. FindSubtitleInfo writes the chosen match onto its SubtitleInfo
 * as highlight fields and asks the main view model to scroll to it. Replacements edit subtitle
 * text in place and then rebuild the affected matches. Closing the dialog clears the highlight
 * state and, if anything was replaced, asks the main view model to update its preview.
 */
#region Using Directives

using GalaSoft.MvvmLight.Command;
using Zenvitor.LightEditorPro.Models;
using System.Windows.Input;
using System.Linq;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.SubtitleEdit;
using Zenvitor.Media.Editing;
using System;
using Zenvitor.CommUtilities.Services.Media;
using System.Collections.Generic;
using System.Text.RegularExpressions;

#endregion

namespace Zenvitor.LightEditorPro.ViewModels
{
	/// <summary>
	/// The view model for the Find And Replace Dialog.
	/// </summary>
	class FindAndReplaceDialogViewModel : DialogViewModel
	{
		/// <summary>
		/// Set by every replacement and read once in OnAfterClose, so the preview is updated only
		/// when text was actually changed.
		/// </summary>
		private bool hasChanged = false;
		public TranslateInfo CurrentTranslate { get; set; }
		/// <summary>
		/// Matches in navigation order; CurrentIndex is a 1-based position in this list, and 0 when
		/// the list is empty.
		/// </summary>
		public List<HighlightSubtitleInfo> HighlightInfos { get; set; }
		/// <summary>
		/// The match whose subtitle currently carries the highlight fields; RemoveHighlight must
		/// clear them before this is pointed at another match.
		/// </summary>
		public HighlightSubtitleInfo CurrentHighlightInfo { get; set; }
		public VideoOperateViewModel MainVM { get; set; }

		private int sumCount = 0;
		public int SumCount
		{
			get
			{
				return sumCount;
			}
			set
			{
				// SetUpDownEnable runs after every assignment, even when the value is unchanged,
				// so the button states always follow the latest count.
				Set(() => this.SumCount, ref sumCount, value);
				SetUpDownEnable();
			}
		}

		private int currentIndex = 0;
		public int CurrentIndex
		{
			get { return currentIndex; }
			set { Set(() => this.CurrentIndex, ref currentIndex, value); }
		}
		private string findWord = "";
		public string FindWord
		{
			get { return findWord; }
			set { Set(() => this.FindWord, ref findWord, value); }
		}
		private string replaceWord = "";
		public string ReplaceWord
		{
			get { return replaceWord; }
			set { Set(() => this.ReplaceWord, ref replaceWord, value); }
		}

		private bool canDown = false;
		public bool CanDown
		{
			get
			{
				return canDown;
			}
			set
			{
				Set(() => CanDown, ref canDown, value);
			}
		}
		private bool canUp = false;
		public bool CanUp
		{
			get
			{
				return canUp;
			}
			set
			{
				Set(() => CanUp, ref canUp, value);
			}
		}
		private bool canReplace = false;
		public bool CanReplace
		{
			get
			{
				return canReplace;
			}
			set
			{
				Set(() => CanReplace, ref canReplace, value);
			}
		}
		private bool isSelectFind = true;
		public bool IsSelectFind
		{
			get
			{
				return isSelectFind;
			}
			set
			{
				Set(() => IsSelectFind, ref isSelectFind, value);
			}
		}
		#region Initialization

		public ICommand NextCommand { get; private set; }
		public ICommand ReplaceCommand { get; private set; }
		public ICommand ShowFindCommand { get; private set; }
		/// <summary>
		/// Default constructor.
		/// </summary>
		public FindAndReplaceDialogViewModel()
		{
			// MainVM and CurrentTranslate stay null on this path; Search and FindSubtitleInfo
			// dereference both, so use the two-argument constructor or set them before searching.
			HighlightInfos = new List<HighlightSubtitleInfo>();
			NextCommand = new RelayCommand<object>((param) => NextCommandImpl(param));
			ReplaceCommand = new RelayCommand<object>((param) => ReplaceCommandImpl(param));
			ShowFindCommand = new RelayCommand<object>((param) => ShowFindCommandImpl(param));
		}
		public FindAndReplaceDialogViewModel(VideoOperateViewModel vm, TranslateInfo translateInfo) : this()
		{
			MainVM = vm;
			CurrentTranslate = translateInfo;
		}
		private void NextCommandImpl(Object obj)
		{
			// A null parameter counts as false, so a command sent without a parameter steps
			// upward; Convert.ToBoolean also accepts a bool or a "True"/"False" string.
			bool isDown = Convert.ToBoolean(obj ?? false);
			if (isDown)
				FindDown();
			else
				FindUp();
		}

		private void ReplaceCommandImpl(Object obj)
		{
			bool isReplaceAll = Convert.ToBoolean(obj ?? false);
			if (isReplaceAll)
			{
				this.ReplaceAllWord(FindWord, ReplaceWord);
				// Index 0 keeps the position ReplaceAllWord already set, so after a replace-all
				// the cursor stays on the first match of the fresh search.
				Search(FindWord, 0);
			}
			else
				this.ReplaceSingleWord(ReplaceWord);
		}

		private void ShowFindCommandImpl(Object obj)
		{
			bool isFind = Convert.ToBoolean(obj);
			IsSelectFind = isFind;
		}
		#endregion
		public void SetUpDownEnable()
		{
			// All three buttons are enabled together exactly when at least one match exists.
			CanUp = CanReplace = CanDown = SumCount > 0;
		}
		public void Search(string text, int index = 0)
		{
			this.HighlightInfos.Clear();
			// An all-blank search leaves the list empty, and RefreshCurrent then sets the count
			// and the cursor to 0.
			text = text.Trim();
			if (text != "")
			{
				if (!CurrentTranslate.IsDouble)
				{
					// Subtitles are taken in BeginTime order and each one's occurrences in the
					// order FindAllOccurrences returns them, so the list is already in navigation
					// order.
					CurrentTranslate.SubtitleList.Where(o => o.Text.Contains(text, StringComparison.Ordinal)).OrderBy(o => o.BeginTime).ToList().ForEach(o =>
					{
						VideoTranslateHelper.FindAllOccurrences(o.Text, text).ForEach(a =>
						{
							this.HighlightInfos.Add(new HighlightSubtitleInfo
							{
								SubtitleInfo = o,
								HighlightText = text,
								HighlightIndex = a
							});
						});
					});
				}
				else
				{
					// In double mode a subtitle qualifies when FinalText2 contains the text, but
					// occurrences are then collected separately from Text and from
					// OtherSubtitleInfo.Text.
					CurrentTranslate.SubtitleList.Where(o => (o.FinalText2).Contains(text, StringComparison.Ordinal)).OrderBy(o => o.BeginTime).ToList().ForEach(o =>
					{
						if (o.Text.Contains(text, StringComparison.Ordinal))
						{
							VideoTranslateHelper.FindAllOccurrences(o.Text, text).ForEach(a =>
							{
								this.HighlightInfos.Add(new HighlightSubtitleInfo
								{
									SubtitleInfo = o,
									HighlightText = text,
									HighlightIndex = a
								});
							});
						}
						// Matches in the paired subtitle get OrderIndex 1, so a later re-sort
						// keeps them after the primary subtitle's matches at the same BeginTime.
						if (o.OtherSubtitleInfo != null && o.OtherSubtitleInfo.Text.Contains(text, StringComparison.Ordinal))
						{
							VideoTranslateHelper.FindAllOccurrences(o.OtherSubtitleInfo.Text, text).ForEach(a =>
							{
								this.HighlightInfos.Add(new HighlightSubtitleInfo
								{
									SubtitleInfo = o.OtherSubtitleInfo,
									HighlightText = text,
									HighlightIndex = a,
									OrderIndex = 1
								});
							});
						}
					});
				}
			}
			RefreshCurrent(index);
		}
		public void RefreshCurrent(int index = 0)
		{
			if (index == 0)
			{
				index = this.CurrentIndex;
			}
			SumCount = HighlightInfos.Count;
			// Out-of-range positions fall back to the first match: CurrentIndex 5 with only 3
			// matches left becomes 1, and with no matches it becomes 0.
			if (index >= 1 && index <= SumCount)
				CurrentIndex = index;
			else if (SumCount > 0)
				CurrentIndex = 1;
			else
				CurrentIndex = 0;
			FindSubtitleInfo(CurrentIndex);
		}
		public void FindDown()
		{
			if (SumCount <= 0)
				return;

			// Wraps around: with 3 matches, stepping down from 3 gives 4, which resets to 1.
			CurrentIndex++;
			if (CurrentIndex > SumCount)
				CurrentIndex = 1;
			FindSubtitleInfo(CurrentIndex);
		}
		public void FindUp()
		{
			if (SumCount <= 0)
				return;

			CurrentIndex--;
			if (CurrentIndex <= 0)
				CurrentIndex = SumCount;
			FindSubtitleInfo(CurrentIndex);
		}
		public void FindSubtitleInfo(int index)
		{
			// Clears the previous subtitle's highlight fields first, so at most one subtitle is
			// marked at a time.
			RemoveHighlight();
			if (SumCount <= 0)
				return;

			if (index < 1)
				index = 1;
			else if (index > SumCount)
				index = SumCount;

			CurrentHighlightInfo = HighlightInfos[index - 1];
			SetHighlight();
			if (CurrentHighlightInfo != null)
			{
				// Midpoint of the subtitle divided by 1000: BeginTime 4000 and EndTime 6000 give
				// 4.0 + 2000 / 2000.0 = 5.0.
				var cp = CurrentHighlightInfo.SubtitleInfo.BeginTime / 1000.0 + (CurrentHighlightInfo.SubtitleInfo.EndTime - CurrentHighlightInfo.SubtitleInfo.BeginTime) / 2000.0;
				MainVM.ExecuteFunction("ScrollToItem", cp);
			}
		}
		public void ReplaceSingleWord(string newText)
		{
			if (CurrentHighlightInfo != null)
			{
				hasChanged = true;
				var res = VideoTranslateHelper.ReplaceOccurrence(CurrentHighlightInfo.SubtitleInfo.Text, CurrentHighlightInfo.HighlightText, newText, CurrentHighlightInfo.HighlightIndex);
				CurrentHighlightInfo.SubtitleInfo.Text = res;

				// Every match position in this subtitle may have shifted, so all of its entries
				// are dropped and found again in the new text, keeping the same OrderIndex.
				HighlightInfos.RemoveAll(o => o.SubtitleInfo == CurrentHighlightInfo.SubtitleInfo);
				VideoTranslateHelper.FindAllOccurrences(res, CurrentHighlightInfo.HighlightText).ForEach(a =>
				{
					this.HighlightInfos.Add(new HighlightSubtitleInfo
					{
						SubtitleInfo = CurrentHighlightInfo.SubtitleInfo,
						HighlightText = CurrentHighlightInfo.HighlightText,
						HighlightIndex = a,
						OrderIndex = CurrentHighlightInfo.OrderIndex
					});
				});
				// The re-found entries were appended at the end; OrderBy is stable, so sorting by
				// BeginTime and then OrderIndex puts them back in place without reordering the
				// rest.
				HighlightInfos = HighlightInfos.OrderBy(o => o.SubtitleInfo.BeginTime).ThenBy(o => o.OrderIndex).ToList();
				// Keeping the same 1-based position moves the cursor onto the match that followed
				// the replaced one when the replaced match is no longer found.
				RefreshCurrent(0);
			}
		}
		public void ReplaceAllWord(string replacedText, string newText)
		{
			replacedText = replacedText.Trim();
			if (HighlightInfos != null && HighlightInfos.Count > 0)
			{
				// One entry per subtitle is enough because Regex.Replace rewrites every occurrence
				// in that text at once; only subtitles already in the match list are touched.
				var g = HighlightInfos.GroupBy(o => o.SubtitleInfo).Select(o => o.First()).ToList();
				foreach (var item in g)
				{
					// Checked against the trimmed argument, so a listed subtitle that does not
					// contain it is left unchanged.
					if (item.SubtitleInfo.Text.Contains(replacedText, StringComparison.Ordinal))
					{
						hasChanged = true;
						// Regex.Escape makes the search text literal, and doubling "$" keeps the
						// replacement literal too, so "$1" stays "$1" instead of becoming a group
						// reference.
						var res = Regex.Replace(item.SubtitleInfo.Text, Regex.Escape(replacedText), newText.Replace("$", "$$"));
						item.SubtitleInfo.Text = res;
					}
				}
				HighlightInfos.Clear();
				// The search runs with the same trimmed text that was replaced.
				Search(replacedText, 1);
			}
		}
		protected override void OnAfterClose()
		{
			base.OnAfterClose();
			if (hasChanged)
			{
				hasChanged = false;
				MainVM.ExecuteFunction("SetPreviewAssAndUpdate", null);
			}
			HighlightInfos.Clear();
			// Assigning 0 also disables the navigation and replace buttons through the SumCount
			// setter.
			SumCount = 0;
			CurrentIndex = 0;
			RemoveHighlight();
		}
		public void RemoveHighlight()
		{
			if (CurrentHighlightInfo != null)
			{
				CurrentHighlightInfo.SubtitleInfo.HasSearched = false;
				CurrentHighlightInfo.SubtitleInfo.HighlightIndex = -1;
				CurrentHighlightInfo.SubtitleInfo.HighlightText = "";
				CurrentHighlightInfo = null;
			}
		}
		public void SetHighlight()
		{
			if (CurrentHighlightInfo != null)
			{
				CurrentHighlightInfo.SubtitleInfo.HasSearched = true;
				CurrentHighlightInfo.SubtitleInfo.HighlightIndex = CurrentHighlightInfo.HighlightIndex;
				CurrentHighlightInfo.SubtitleInfo.HighlightText = CurrentHighlightInfo.HighlightText;
			}
		}
	}
	/// <summary>
	/// One match: the subtitle holding it, the searched text, the value FindAllOccurrences returned
	/// (passed back to ReplaceOccurrence to pick that occurrence), and OrderIndex, 0 for a primary
	/// subtitle and 1 for a paired one, used as the secondary sort key.
	/// </summary>
	public class HighlightSubtitleInfo
	{
		public SubtitleInfo SubtitleInfo { get; set; }
		public string HighlightText { get; set; }
		public int HighlightIndex { get; set; }
		public int OrderIndex { get; set; }
	}
}
