/*
 * Keeps a find-and-replace dialog's match list in step with the subtitles of a TranslateInfo.
 * Search collects every occurrence of the trimmed text in BeginTime order, and a 1-based cursor
 * walks that list with wrap-around. The selected match is written onto its SubtitleInfo as
 * highlight fields before the main view model is asked to scroll there. Single and bulk
 * replacements rewrite subtitle text directly and then rebuild the affected matches. Closing
 * resets everything and triggers one preview update if any text changed.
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
	class FindReplaceDialogViewModel : DialogViewModel
	{
		/// <summary>
		/// Stays true from the first replacement until the dialog closes.
		/// </summary>
		private bool hasChanged = false;
		public TranslateInfo CurrentTranslate { get; set; }
		public List<HighlightSubtitleInfo> HighlightInfos { get; set; }
		/// <summary>
		/// Held so that its subtitle's highlight fields can be reset before another match is
		/// selected.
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
				Set(() => this.SumCount, ref sumCount, value);
				// Called even when the count does not change, keeping CanUp, CanDown and
				// CanReplace tied to the latest count.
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
		public FindReplaceDialogViewModel()
		{
			// The parameterless path leaves MainVM and CurrentTranslate null, and Search and
			// FindSubtitleInfo dereference both.
			HighlightInfos = new List<HighlightSubtitleInfo>();
			NextCommand = new RelayCommand<object>((param) => NextCommandImpl(param));
			ReplaceCommand = new RelayCommand<object>((param) => ReplaceCommandImpl(param));
			ShowFindCommand = new RelayCommand<object>((param) => ShowFindCommandImpl(param));
		}
		public FindReplaceDialogViewModel(VideoOperateViewModel vm, TranslateInfo translateInfo) : this()
		{
			MainVM = vm;
			CurrentTranslate = translateInfo;
		}
		private void NextCommandImpl(Object obj)
		{
			// A true parameter steps forward; null or false steps back.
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
				// ReplaceAllWord has already searched again and set the cursor to 1; this second
				// search, with index 0, keeps that position.
				this.ReplaceAllWord(FindWord, ReplaceWord);
				Search(FindWord, 0);
			}
			else
				this.ReplaceSingleWord(ReplaceWord);
		}

		private void ShowFindCommandImpl(Object obj)
		{
			// Convert.ToBoolean returns false for null, so a missing parameter clears
			// IsSelectFind.
			bool isFind = Convert.ToBoolean(obj);
			IsSelectFind = isFind;
		}
		#endregion
		public void SetUpDownEnable()
		{
			CanUp = CanReplace = CanDown = SumCount > 0;
		}
		public void Search(string text, int index = 0)
		{
			this.HighlightInfos.Clear();
			// Trimming means " word " and "word" find the same matches.
			text = text.Trim();
			if (text != "")
			{
				// In single mode only each subtitle's own Text is searched, and every match gets
				// OrderIndex 0.
				if (!CurrentTranslate.IsDouble)
				{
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
					// Double mode filters on FinalText2 but collects positions from Text and from
					// the paired OtherSubtitleInfo, with the paired ones tagged OrderIndex 1.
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
			// With 4 matches, a requested 2 is kept, 7 falls back to 1, and an empty list gives 0.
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

			CurrentIndex++;
			if (CurrentIndex > SumCount)
				CurrentIndex = 1;
			FindSubtitleInfo(CurrentIndex);
		}
		public void FindUp()
		{
			if (SumCount <= 0)
				return;

			// Stepping up from the first match gives 0, which wraps to the last.
			CurrentIndex--;
			if (CurrentIndex <= 0)
				CurrentIndex = SumCount;
			FindSubtitleInfo(CurrentIndex);
		}
		public void FindSubtitleInfo(int index)
		{
			RemoveHighlight();
			if (SumCount <= 0)
				return;

			// Clamping handles a stale position: 9 with 4 matches selects 4.
			if (index < 1)
				index = 1;
			else if (index > SumCount)
				index = SumCount;

			// The list is 0-based while the cursor is 1-based.
			CurrentHighlightInfo = HighlightInfos[index - 1];
			SetHighlight();
			if (CurrentHighlightInfo != null)
			{
				// The scroll target is the subtitle's midpoint divided by 1000: 10000 to 13000
				// gives 10.0 + 3000 / 2000.0 = 11.5.
				var cp = CurrentHighlightInfo.SubtitleInfo.BeginTime / 1000.0 + (CurrentHighlightInfo.SubtitleInfo.EndTime - CurrentHighlightInfo.SubtitleInfo.BeginTime) / 2000.0;
				MainVM.ExecuteFunction("ScrollToItem", cp);
			}
		}
		public void ReplaceSingleWord(string newText)
		{
			if (CurrentHighlightInfo != null)
			{
				hasChanged = true;
				// Only the occurrence identified by HighlightIndex is replaced; other occurrences
				// in the same text keep their wording.
				var res = VideoTranslateHelper.ReplaceOccurrence(CurrentHighlightInfo.SubtitleInfo.Text, CurrentHighlightInfo.HighlightText, newText, CurrentHighlightInfo.HighlightIndex);
				CurrentHighlightInfo.SubtitleInfo.Text = res;

				// The edited subtitle's old entries are stale, so they are removed and rebuilt
				// from the new text.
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
				// The stable sort returns the rebuilt entries to their BeginTime slot, with paired
				// subtitles after primary ones.
				HighlightInfos = HighlightInfos.OrderBy(o => o.SubtitleInfo.BeginTime).ThenBy(o => o.OrderIndex).ToList();
				RefreshCurrent(0);
			}
		}
		public void ReplaceAllWord(string replacedText, string newText)
		{
			if (HighlightInfos != null && HighlightInfos.Count > 0)
			{
				// The first entry per subtitle is enough because the regex replaces all
				// occurrences in one pass.
				var g = HighlightInfos.GroupBy(o => o.SubtitleInfo).Select(o => o.First()).ToList();
				foreach (var item in g)
				{
					// Uses each entry's stored HighlightText rather than the argument, so the text
					// replaced is the text the last search found; replacedText only drives the
					// follow-up search.
					if (item.SubtitleInfo.Text.Contains(item.HighlightText, StringComparison.Ordinal))
					{
						hasChanged = true;
						// Escaping keeps regex metacharacters literal, and "$$" keeps any "$" in
						// the new text literal.
						var res = Regex.Replace(item.SubtitleInfo.Text, Regex.Escape(item.HighlightText), newText.Replace("$", "$$"));
						item.SubtitleInfo.Text = res;
					}
				}
				HighlightInfos.Clear();
				// Search trims replacedText itself and, with index 1, selects the first remaining
				// match.
				Search(replacedText, 1);
			}
		}
		protected override void OnAfterClose()
		{
			base.OnAfterClose();
			// A single preview update covers all edits made while the dialog was open.
			if (hasChanged)
			{
				hasChanged = false;
				MainVM.ExecuteFunction("SetPreviewAssAndUpdate", null);
			}
			HighlightInfos.Clear();
			// Resetting the count through its setter also disables the buttons.
			SumCount = 0;
			CurrentIndex = 0;
			RemoveHighlight();
		}
		public void RemoveHighlight()
		{
			// Undoes the three fields SetHighlight wrote and forgets the match.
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
}
