/*
 * Drives the conversion list's interactive behaviour: a popup for choosing each task's subtitle,
 * removing tasks, loading dropped or chosen files into tasks behind a progress dialog, and keeping
 * the buttons, the merge checkbox, the grid height and the player preview in step with
 * conversionTaskBindingSource. The subtitle popup and the list handlers share per-task state
 * (SubtitlesHistory and the SettingTaskSubtitle flag) and the player bound to picPlayer through
 * PlayerService. Any change to the binding source raises ListChanged, which recomputes control
 * states and the job count.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Controls.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reactive.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
	public partial class UserControlConvert : UserControl
	{
		private void SetTaskSubtitle(ConversionTask conversionTask, Rectangle rectangle)
		{
			if (conversionTask == null) return;

			// Drops history entries whose subtitle file no longer exists; ToArray snapshots the
			// keys so nothing is removed while they are being enumerated.
			conversionTask.SubtitlesHistory.Keys.Where(item => !File.Exists(item.SubInfo.SubtitlesPath)).ToArray().ForEach(item => conversionTask.SubtitlesHistory.TryRemove(item, out _));
			// SettingTaskSubtitle is set while the popup is open, and it stays set if the popup
			// closes with the mouse still over the cell, so a call made in that state opens no
			// second popup.
			if (conversionTask.Task != null && !conversionTask.SettingTaskSubtitle)
			{
				var task = conversionTask.Task;
				ImageListBox listBox = new ImageListBox { Dock = DockStyle.Fill, ItemHeight = DpiEx.GetScaledValue(20, DpiEx.ScaleXY.Y), ItemCornerRadius = new ArcRadiusF(3f),
					NormalBackColor = Color.FromArgb(246, 247, 247),
					HoverBackColor = Color.FromArgb(231, 231, 232),
					DownBackColor = Color.FromArgb(216, 216, 217),
					NormalForeColor = Color.FromArgb(102, 102, 102),
					ClickToClose = true
				};

				// Item order matters for the selection maths below: the current external subtitle,
				// the other history entries, the input's embedded streams, then Empty, then New
				// (New only for non-audio outputs).
				if (conversionTask.Task.sub_info != null)
				{
					ProfileSubtitle profile = new ProfileSubtitle((Zenvitor.VideoConverter.Resources.SubtitleInfo)conversionTask.Task.sub_info);
					listBox.Items.Add(profile);
					// Leaves out the history entry that compares equal to the current subtitle, so
					// it is not listed twice.
					listBox.Items.AddRange(conversionTask.SubtitlesHistory.Keys.Where(item => item != profile).OfType<object>().ToArray());
				}
				else
				{
					listBox.Items.AddRange(conversionTask.SubtitlesHistory.Keys.OfType<object>().ToArray());
				}
				if (conversionTask.InProfile != null && !conversionTask.InProfile.Subtitles.IsNullOrEmpty())
				{
					listBox.Items.AddRange(conversionTask.InProfile.Subtitles.SelectMany(profile => profile.StreamInfos).OfType<object>().ToArray());
				}
				listBox.Items.Add(ProfileSubtitle.Empty);
				if (!conversionTask.IsToAudio)
					listBox.Items.Add(ProfileSubtitle.New);

				using (Graphics g = CreateGraphics())
				{
					// Width of the widest item text, rounded up; Max cannot see an empty list
					// because Empty is always added.
					double width = listBox.Items.OfType<object>().Select(o => listBox.GetItemText(o)).Max(s => Math.Ceiling(g.MeasureString(s, listBox.Font).Width));
					// At most 8 rows are shown, with 20 pixels added for a scrollbar beyond that;
					// e.g. 10 items with ItemHeight 20 give a height of 8*20 plus the scaled
					// 2-pixel border.
					listBox.Size = new Size((int)Math.Max(rectangle.Width, width + DpiEx.GetScaledValue(9, DpiEx.ScaleXY.X) + (listBox.Items.Count > 8 ? 20 : 0)), Convert.ToInt32(Math.Max(0, Math.Min(listBox.Items.Count, 8)) * listBox.ItemHeight + DpiEx.GetScaledValue(2, DpiEx.ScaleXY.Y)));
				}
				if (conversionTask.Task.sub_info != null)
				{
					listBox.SelectedIndex = 0;
				}
				else if (task.subtitle_stream != -1)
				{
					var item = listBox.Items.OfType<StreamInfo>().Select((info, index) => new { info, index }).FirstOrDefault(_ => _.info.Index == task.subtitle_stream);
					if (item != null)
					{
						// The stream's position among the StreamInfo items is offset by the number
						// of ProfileSubtitle items that carry a SubInfo; e.g. two such entries and
						// a match at stream position 1 give index 3, clamped into the list.
						listBox.SelectedIndex = (item.index + listBox.Items.OfType<ProfileSubtitle>().Count(profile => profile.SubInfo != null)).Clamp(0, listBox.Items.Count - 1);
					}
				}
				else
				{
					// Count - 2 is the item two from the end, which is Empty when New is appended;
					// with a single item, -1 is clamped to 0.
					listBox.SelectedIndex = (listBox.Items.Count - 2).Clamp(0, listBox.Items.Count - 1);
				}

                Popup cb = new Popup(listBox) { Host = { BackColor = Color.FromArgb(246, 247, 247) } };
				cb.Opened += (sender, args) => { conversionTask.SettingTaskSubtitle = true; };
				cb.Closing += (sender, args) =>
				{
					if (!rectangle.Contains(Control.MousePosition))
					{
						conversionTask.SettingTaskSubtitle = false;
					}
				};
				cb.Closed += (sender, args) =>
				{
					// The choice is applied only on close: an embedded stream clears any external
					// subtitle, while an external one sets subtitle_stream to -1, so only one
					// source is active.
					var value = listBox.SelectedItem;
					if (value is StreamInfo)
					{
						var streamInfo = (StreamInfo)value;
						task.subtitle_stream = streamInfo.Index;
						task.sub_info = null;
					}
					else if (value is ProfileSubtitle)
					{
						var profile = (ProfileSubtitle)value;
						if (profile.IsNew)
						{
							// Shows an open-file dialog, keeps the first path only if that file
							// exists, and handles the result on the UI thread through
							// ControlSchedulerEx, so the picked file is applied after this handler
							// has already returned.
							Global.SupportedFormats.GetSubtitlesFilter(false).GetOpenFilePaths(false)
								.Select(strings => strings.FirstOrDefault())
								.Where(File.Exists)
								.Take(1)
								.ObserveOn(new ControlSchedulerEx(this))
								.Subscribe(file =>
								{
									float fontSize;
									using (Graphics g = CreateGraphics())
									{
										// Font size is derived from the output width
										// task.out_reso_w and a fixed sample string, so the
										// default subtitle size scales with the output resolution.
										fontSize = g.GetNearestFontSize(FontFamily.GenericSansSerif, task.out_reso_w, "以视频宽度的一行摆下二十个汉字为默认标准", 0.1f, 1f, 1000f);
									}

									Zenvitor.VideoConverter.Resources.SubtitleInfo subtitleInfo = new Zenvitor.VideoConverter.Resources.SubtitleInfo { SubtitlesPath = file };
									// 1033 is the en-US culture identifier, so the family name is
									// taken in English whatever the system language.
									subtitleInfo.SubtitleParams.pFontname = FontFamily.GenericSansSerif.GetName(1033);
									// Invariant culture keeps a period as the decimal separator on
									// every locale.
									subtitleInfo.SubtitleParams.pFontSize = fontSize.ToString("F8", System.Globalization.CultureInfo.InvariantCulture);

									// The history is used as a set: only the key matters, and the
									// value is null.
									conversionTask.SubtitlesHistory[new ProfileSubtitle(subtitleInfo)] = null;
									task.subtitle_stream = -1;
									task.sub_info = (Zenvitor.Media.FFMpeg.SubtitleInfo)subtitleInfo;
									dgvConversions.Refresh();

								});
						}
						else
						{
							task.subtitle_stream = -1;
							task.sub_info = (Zenvitor.Media.FFMpeg.SubtitleInfo)profile.SubInfo;
						}
					}
					// Also runs when the New dialog is still pending; the subscription refreshes
					// again once a file is applied.
					dgvConversions.Refresh();
				};
				cb.Show(dgvConversions, dgvConversions.PointToClient(new Point(rectangle.Left, rectangle.Bottom + DpiEx.GetScaledValue(1, DpiEx.ScaleXY.X))), ToolStripDropDownDirection.BelowRight);
			}
		}

		/// <summary>
		/// Asks for confirmation only when the ConvertConfirmOnDelete setting is on; each non-null
		/// task is disposed before it is removed from the binding source.
		/// </summary>
		private void RemoveTasks(ConversionTask[] tasks)
		{
			if (tasks.IsNullOrEmpty()) return;
			if (!CallbackService.AppSettingsGet<bool>("ConvertConfirmOnDelete") ||
			    Zenvitor.Utils.VideoConverter.Controls.Forms.Invoker.FormMessageBox.Show(FindForm(), Languages.Get("remove_convert_task_confirm", false), Languages.Get("confirm", false),
					MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
			{
				tasks.Where(task => task != null).ForEach(task =>
				{
					task.Dispose();
					conversionTaskBindingSource.Remove(task);
				});
			}
		}

		/// <summary>
		/// Synchronized locks on the instance, so overlapping calls run one after another.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		private void AddFilesImpl(string[] files)
		{
			var owner = FindForm();
			if (owner == null) return;

			using (FormProgress formProgress = new FormProgress())
			{
				// The owner is disabled while the dialog runs and re-enabled here however the
				// dialog closes.
				formProgress.FormClosed += (o, args) => { owner.Enabled = true; };
				// The task is created unstarted and handed to formProgress.Task; its state is an
				// anonymous object read back through dynamic.
				var task = new Task<Tuple<string, ConversionTask>[]>(obj =>
				{
					var datas = ((string[])(((dynamic)obj).files));
					var progress = ((FormProgress)(((dynamic)obj).form));
					// Cancellation is checked before each file, so cancelling stops further files
					// from being opened; progress runs 0 to 10000, e.g. the first of 4 files
					// reports 2500.
					return datas.Where(File.Exists).Where(file => !progress.Cancellation.IsCancellationRequested).Do(file => progress.Invoke(new Action(() => progress.Information = Path.GetFileName(file))))
															   .Select(file =>
															   {
																   ConversionTask conversionTask = ConversionTask.Create(file, true);
																   // Files that are not valid media are disposed and
																   // kept as a null placeholder, which the caller
																   // filters out.
																   if (conversionTask.IsValidMedia()) return Tuple.Create(file, conversionTask);
																   conversionTask.Dispose();
																   return Tuple.Create<string, ConversionTask>(file, null);
															   })
															   .Do((item, index) => progress.Invoke(new Action(() => progress.Progress = Convert.ToInt32(10000.0 * (index + 1) / datas.Length))))
															   .ToArray();
				}, new { files, form = formProgress });
				formProgress.Task = task;
				owner.Enabled = false;

				// Results are added only after an OK close and a task that finished without
				// cancellation or fault.
				if (formProgress.ShowDialog(owner) == DialogResult.OK && task.IsCompleted && !task.IsCanceled && !task.IsFaulted)
				{
					conversionTaskBindingSource.AddRangeObjects(task.Result.Where(item => item != null && item.Item2 != null).Select(item => item.Item2));
				}

			}
		}

		private void conversionTaskBindingSource_ListChanged(object sender, ListChangedEventArgs e)
		{
			var bindingSource = sender as BindingSource;
			if (bindingSource != null)
			{
				btnEdit.Enabled = bindingSource.Count > 0;
				btnClear.Enabled = bindingSource.Count > 0;
				btnRemove.Enabled = bindingSource.Count > 0;
				btnShowFullscreen.Enabled = bindingSource.Count > 0;
				btnSnapshot.Enabled = bindingSource.Count > 0;
				chkConvert.Enabled = bindingSource.Count > 0;
				tablePanelListAreaCover.Visible = bindingSource.Count <= 0;
				if (bindingSource.Count <= 0)
				{
					picPlayer.Image = null;
				}
				// Merging needs at least two tasks and a current profile other than GIF; when it
				// is disabled, its check is cleared too, so no stale merge request remains.
				var chkMergeEnable = bindingSource.Count > 1 && !string.Equals("GIF", Zenvitor.Utils.VideoConverter.Infrastructure.Helper.Singleton<Zenvitor.Utils.VideoConverter.Model.ConversionParameters>.Instance.CurrentProfile.Name, StringComparison.OrdinalIgnoreCase);
				chkMerge.Enabled = chkMergeEnable;
				if (!chkMergeEnable)
				{
					chkMerge.Checked = false;
				}
				// The grid is sized to exactly fit its rows.
				dgvConversions.Height = bindingSource.Count * dgvConversions.RowTemplate.Height;
				var task = PlayerService.GetPlayingTask(picPlayer);
				// Stops the player when its task is no longer in the list, matching by reference
				// or by the same input file, ignoring case.
				if (task != null && !(bindingSource.OfType<ConversionTask>().Any(
					conversionTask => ReferenceEquals(conversionTask.Task, task) || (conversionTask.Task != null && string.Equals(conversionTask.Task.in_file, task.in_file, StringComparison.OrdinalIgnoreCase))
				)))
				{
					picPlayer.Image = null;
					PlayerService.SetPlay(picPlayer, null);
				}
				JobsCountChanged.Raise(null, DataChangedEventArgs.Create(0, bindingSource.Count));
			}

			// Repaints only for an item change whose index passes IsClampNeq against -1 and
			// RowCount and whose row is on screen.
			if (e.ListChangedType == ListChangedType.ItemChanged && e.NewIndex.IsClampNeq(-1, dgvConversions.RowCount) && dgvConversions.Rows[e.NewIndex].Displayed)
			{
				dgvConversions.Refresh();
			}
		}

		private void conversionTaskBindingSource_CurrentChanged(object sender, EventArgs e)
		{
			var bindingSource = sender as BindingSource;
			// Null when there is no valid current position or the current item is not a
			// ConversionTask.
			ConversionTask task = bindingSource != null && bindingSource.Position.IsClampNeq(-1, bindingSource.Count) && bindingSource.Current is ConversionTask ? (ConversionTask)bindingSource.Current : null;

			if (task != null && PlayerService.GetPlayingTask(picPlayer) == null)
			{
				// A clone is shown only when nothing is playing, so the picture box holds its own
				// copy of the thumbnail.
				picPlayer.Image = task.Thumbnail?.Clone() as Image;
			}

			// Called even with null, so the player is told when there is no current task.
			PlayerService.SetTask(picPlayer, task, false);
		}

		private void tablePanelListArea_Resize(object sender, EventArgs e)
		{
			tablePanelListAreaCover.Height = (((Control)sender).Height);
		}

		private void dgvConversions_MouseLeave(object sender, EventArgs e)
		{
			((DataGridViewEx)sender).Refresh();
			toolTip.Hide((DataGridViewEx)sender);
		}

		private void dgvConversions_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
		{
			if (e.Button == MouseButtons.Left)
			{
				// Records the pressed row for a later drag.
				_indexToDrag = e.RowIndex;
			}
			else if (e.Button == MouseButtons.Right)
			{
				var dataGridView = sender as DataGridView;
				if (dataGridView != null && e.RowIndex.IsClampNeq(-1, dataGridView.RowCount))
				{
					var row = dataGridView.Rows[e.RowIndex];
					// A right-click on an unselected row makes it the only selection, while
					// clicking inside an existing selection keeps it for a context action.
					if (!row.Selected)
					{
						dataGridView.ClearSelection();
						row.Selected = true;
					}
				}
			}
		}

	}
}
