/*
 * Event handlers of the task editor that turn edits on the crop, adjust, effect and watermark
 * controls into fields of EditTask, mostly followed by a RefreshPlayer call. The crop rectangle
 * goes to a FormPlayerCaptureMask kept in chkAdjustCrop.Tag, aspect choices become an
 * eight-decimal invariant ratio string, and audio delay and speed reset each other. Watermarks
 * live in a BindingSource whose ListChanged, CurrentChanged and CurrentItemChanged events keep one
 * widget per watermark in panelListWatermark and load the selected one into the position controls.
 * Watermark rectangles are stored as fractions of a reference size and turned back into pixels of
 * the current output size. panelListWatermark.Tag carries the selected watermark between these
 * handlers.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reactive.Linq;
using System.Windows.Forms;
using Zenvitor.Media.FFMpeg;
using SubtitleInfo = Zenvitor.Media.FFMpeg.SubtitleInfo;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.UserControlConvert.Forms.NoActive;
using Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle;
using Zenvitor.VideoConverter.Resources;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    /// <summary>
    ///     Редактор задачи.
    /// </summary>
    internal partial class FormEditor : FormBase
    {
        #region События - Элементы управления - Регулировка кадра (Manual>Crop)

        /// <summary>
        ///     Сброс области кадрирования.
        /// </summary>
        private void btnAdjustCropReset_Click(object sender, EventArgs e)
        {
            (chkAdjustCrop.Tag as FormPlayerCaptureMask)?.ResetTargetRectangle();
        }

        /// <summary>
        ///     Применение кадрирования.
        /// </summary>
        private void btnAdjustCropOK_Click(object sender, EventArgs e)
        {
            // This method writes no rectangle itself; its only action is to uncheck the crop
            // toggle.
            chkAdjustCrop.Checked = false;
        }

        /// <summary>
        ///     Изменение значения области кадрирования.
        /// </summary>
        private void udAdjustTargetRect_ValueChanged(object sender, DataChangedEventArgs<long> e)
        {
            // If the toggle's Tag holds no FormPlayerCaptureMask, the as-cast gives null and the
            // edit is dropped.
            var formCaptureMask = chkAdjustCrop.Tag as FormPlayerCaptureMask;
            // All four up-downs are read on any single change, so the mask always gets a whole
            // rectangle. It is in the same units the up-downs show.
            if (formCaptureMask != null)
                formCaptureMask.TargetRectangle = new RectangleF(Convert.ToSingle(udAdjustTargetX.Value),
                                                                 Convert.ToSingle(udAdjustTargetY.Value),
                                                                 Convert.ToSingle(udAdjustTargetW.Value),
                                                                 Convert.ToSingle(udAdjustTargetH.Value));
        }

        #endregion

        #region События - Элементы управления - Регулировка кадра (Manual>Adjust)

        /// <summary>
        ///     Изменение соотношения сторон.
        /// </summary>
        private void cmbAdjustAspectRatio_SelectedItemChanged(object sender, DataChangedEventArgs<object> e)
        {
            // The crop toggle is switched off before any size is recomputed.
            chkAdjustCrop.Checked = false;
            // The output size comes from the first preset of the output profile. With no profile
            // or no presets, videoProfile is null and out_reso_w and out_reso_h keep their current
            // values.
            var videoProfile = ConversionTask?.OutProfile == null || ConversionTask.OutProfile.Presets.IsNullOrEmpty()
                                   ? null
                                   : ConversionTask.OutProfile.Presets[0].Video;
            if (videoProfile != null)
            {
                int vPRODUCING;
                // An unparsable profile width or height falls back to the input resolution. Each
                // ratio change starts again from this size, so a size narrowed by an earlier
                // crop-area choice is not narrowed again.
                EditTask.out_reso_w = Int32.TryParse(videoProfile.Width, NumberStyles.Any, CultureInfo.InvariantCulture, out vPRODUCING) ? vPRODUCING : EditTask.in_reso_w;
                EditTask.out_reso_h = Int32.TryParse(videoProfile.Height, NumberStyles.Any, CultureInfo.InvariantCulture, out vPRODUCING) ? vPRODUCING : EditTask.in_reso_h;
            }
            // The previous choice is cleared so that at most one of the flags or a ratio string is
            // set below. An unmatched item leaves all of them cleared.
            EditTask.aspect_ratio = null;
            _isCropOriginal = false;
            _isCrop = false;
            // Items are matched by their displayed text against the localized string, ignoring
            // case.
            if (String.Equals(Languages.Get("original_size", false), Convert.ToString(e.NewData), StringComparison.OrdinalIgnoreCase))
            {
                _isCropOriginal = true;
                // The ratio of the crop rectangle is used when it has a positive size, else the
                // input resolution. For example, crop 1440x1080 gives "1.33333333" and input
                // 1920x1080 gives "1.77777778".
                EditTask.aspect_ratio = EditTask.crop_rect.Width <= 0 || EditTask.crop_rect.Height <= 0
                                            ? (EditTask.in_reso_w / (double)EditTask.in_reso_h).ToString("F8", CultureInfo.InvariantCulture)
                                            : (EditTask.crop_rect.Width / (double)EditTask.crop_rect.Height).ToString("F8", CultureInfo.InvariantCulture);
            }
            else if (String.Equals(Languages.Get("croparea_size", false), Convert.ToString(e.NewData), StringComparison.OrdinalIgnoreCase))
            {
                // The crop-area choice sets no aspect_ratio string. It reshapes the output size
                // instead.
                _isCrop = true;
                if (EditTask.crop_rect.Width > 0)
                {
                    if (EditTask.crop_rect.Height > 0)
                    {
                        var videoSize = default(Rectangle);
                        // GetCropRect gets a zeroed rectangle, the current output size and the
                        // crop's width/height ratio. The width and height it leaves in videoSize
                        // become the new output size. A crop rectangle without positive width and
                        // height leaves the size as parsed above.
                        CommonClass.GetCropRect(ref videoSize, EditTask.out_reso_w, EditTask.out_reso_h,
                                                EditTask.crop_rect.Width / (double)EditTask.crop_rect.Height);
                        EditTask.out_reso_w = videoSize.Width;
                        EditTask.out_reso_h = videoSize.Height;
                    }
                }
            }
            else
            {
                // The fixed ratios need the exact item text. Any other text leaves aspect_ratio
                // null.
                switch (Convert.ToString(e.NewData))
                {
                    case "16:9":
                        // Gives "1.77777778".
                        EditTask.aspect_ratio = (16d / 9d).ToString("F8", CultureInfo.InvariantCulture);
                        break;
                    case "4:3":
                        EditTask.aspect_ratio = (4d / 3d).ToString("F8", CultureInfo.InvariantCulture);
                        break;
                    case "2.35:1":
                        // Gives "2.35000000".
                        EditTask.aspect_ratio = 2.35.ToString("F8", CultureInfo.InvariantCulture);
                        break;
                }
            }
            RefreshPlayer();
        }

        /// <summary>
        ///     Изменение задержки.
        /// </summary>
        private void udlongAdjustSynchronize_ValueChanged(object sender, DataChangedEventArgs<long> e)
        {
            // Delay and speed exclude each other, so a nonzero delay puts the speed back to 1. If
            // that assignment runs the speed handler, that handler zeroes adelay. This is why
            // pts_rate and adelay are written only after it.
            if (e.NewData != 0)
                uddoubleEffectSpeed.Value = 1;
            EditTask.pts_rate = 1;
            // The value is negated and scaled by 1000, so 2 becomes -2000. The checked context
            // throws OverflowException instead of wrapping.
            EditTask.adelay = checked(-e.NewData * 1000);
            RefreshPlayer();
        }

        /// <summary>
        ///     Изменение скорости.
        /// </summary>
        private void uddoubleEffectSpeed_ValueChanged(object sender, DataChangedEventArgs<double> e)
        {
            // Any speed ApproxEquals does not match to 1 clears the delay control. The delay field
            // is then forced to 0 here as well.
            if (!e.NewData.ApproxEquals(1))
                udlongAdjustSynchronize.Value = 0;
            EditTask.pts_rate = e.NewData;
            EditTask.adelay = 0;
            RefreshPlayer();
        }

        /// <summary>
        ///     Изменение громкости.
        /// </summary>
        private void udlongEffectVolume_ValueChanged(object sender, DataChangedEventArgs<long> e)
        {
            // Convert.ToInt32 throws OverflowException for a long outside the int range. The same
            // holds for contrast, brightness and saturation below.
            EditTask.volume = Convert.ToInt32(e.NewData);
            RefreshPlayer();
        }

        /// <summary>
        ///     Изменение контрастности.
        /// </summary>
        private void udlongEffectContrast_ValueChanged(object sender, DataChangedEventArgs<long> e)
        {
            // Copies the control value to EditTask.contrast and redraws the preview.
            EditTask.contrast = Convert.ToInt32(e.NewData);
            RefreshPlayer();
        }

        /// <summary>
        ///     Изменение яркости.
        /// </summary>
        private void udlongEffectBrightness_ValueChanged(object sender, DataChangedEventArgs<long> e)
        {
            // Copies the control value to EditTask.brightness and redraws the preview.
            EditTask.brightness = Convert.ToInt32(e.NewData);
            RefreshPlayer();
        }

        /// <summary>
        /// Изменение насыщенности.
        /// </summary>
        private void udlongEffectSaturation_ValueChanged(object sender, DataChangedEventArgs<long> e)
        {
            // Copies the control value to EditTask.saturation and redraws the preview.
            EditTask.saturation = Convert.ToInt32(e.NewData);
            RefreshPlayer();
        }
        #endregion

        #region События - Элементы управления - Водяные знаки (Effect>Watermark)

        /// <summary>
        ///     Изменение набора водяных знаков.
        /// </summary>
        /// <remarks>Только <c>Reset</c>, <c>ItemAdded</c>, <c>ItemDeleted</c>. Исключено: <c>ItemMoved</c>, <c>ItemChanged</c>, <c>PropertyDescriptorAdded</c>, <c>PropertyDescriptorChanged</c>, <c>PropertyDescriptorDeleted</c>.</remarks>
        private void formEditorWatermarkBindingSource_ListChanged(object sender, ListChangedEventArgs e)
        {
            // Events raised by something other than a BindingSource are ignored.
            var bindingSource = sender as BindingSource;
            if (bindingSource != null)
                if (e.ListChangedType == ListChangedType.Reset
                    || e.ListChangedType == ListChangedType.ItemAdded
                    || e.ListChangedType == ListChangedType.ItemDeleted)
                {
                    // Remove and both move buttons are usable only while at least one watermark
                    // exists. RemoveCurrent in btnWatermarkRemove_Click relies on this.
                    btnWatermarkRemove.Enabled = bindingSource.Count > 0;
                    rpbtnWatermarkMoveUp.Enabled = bindingSource.Count > 0;
                    rpbtnWatermarkMoveDown.Enabled = bindingSource.Count > 0;
                    // With an empty list the position and transparency controls are disabled here.
                    // With a non-empty list their state is left to CurrentItemChanged.
                    if (bindingSource.Count <= 0)
                    {
                        udWatermarkX.Enabled = false;
                        udWatermarkY.Enabled = false;
                        udWatermarkW.Enabled = false;
                        udWatermarkH.Enabled = false;
                        trackWatermarkTransparency.Enabled = false;
                    }

                    // Layout stays suspended while widgets are added or removed. It is resumed
                    // with a layout pass at the end.
                    panelListWatermark.SuspendLayout();
                    switch (e.ListChangedType)
                    {
                        case ListChangedType.Reset:
                            // An empty Reset clears every control in the panel. Otherwise only the
                            // widgets whose watermark is no longer in the list are removed and
                            // disposed. Reset itself creates no widgets; only ItemAdded does.
                            if (bindingSource.Count <= 0)
                                panelListWatermark.Controls.Clear();
                            else
                            {
                                // Both sides are copied to arrays first, so the panel's Controls
                                // collection is not changed while it is being enumerated.
                                var exists = bindingSource.OfType<Watermark>().ToArray();
                                panelListWatermark.Controls.OfType<WUCItemWatermark>().Where(uc => !exists.Contains(uc.Watermark)).ToArray().ForEach(ctrl => panelListWatermark.RemoveAndDispose(ctrl));
                            }
                            break;
                        case ListChangedType.ItemAdded:
                            // Each added watermark gets its own widget, sized from the watermark's
                            // ReferenceSize.
                            var watermark = bindingSource[e.NewIndex] as Watermark;
                            if (watermark != null)
                            {
                                var ucWatermark = new WUCItemWatermark(watermark) { OutSize = watermark.ReferenceSize };
                                // Selecting a widget records its watermark in
                                // panelListWatermark.Tag. CurrentChanged then moves the list
                                // position to that watermark.
                                ucWatermark.LastSelectedEvent += (o, args) => panelListWatermark.Tag = ucWatermark.Watermark;
                                panelListWatermark.AddControl(ucWatermark);
                                // The widget's child index is set to the list index, so widget
                                // order follows list order. An insert at 0 puts the widget at
                                // child index 0.
                                panelListWatermark.Controls.SetChildIndex(ucWatermark, e.NewIndex);
                                // A new widget is selected only when no selection is recorded in
                                // the Tag. The flag passed is true for an empty Text, as a new
                                // text watermark has.
                                if (panelListWatermark.Tag == null)
                                    ucWatermark.SelectThis(ucWatermark.Watermark != null && string.IsNullOrEmpty(ucWatermark.Watermark.Text));
                            }
                            break;
                        case ListChangedType.ItemDeleted:
                            // Same removal as for a non-empty Reset: the widgets whose watermark
                            // has left the list are disposed.
                            var exists2 = bindingSource.OfType<Watermark>().ToArray();
                            panelListWatermark.Controls.OfType<WUCItemWatermark>().Where(uc => !exists2.Contains(uc.Watermark)).ToArray().ForEach(ctrl => panelListWatermark.RemoveAndDispose(ctrl));
                            break;
                    }

                    panelListWatermark.ResumeLayout(true);
                    panelListWatermark.Refresh();
                }
        }

        /// <summary>
        ///     Изменение текущего водяного знака.
        /// </summary>
        private void formEditorWatermarkBindingSource_CurrentChanged(object sender, EventArgs e)
        {
            // A watermark in panelListWatermark.Tag takes priority, and the position follows it.
            // IndexOf gives -1 for a watermark no longer in the list.
            var bindingSource = sender as BindingSource;
            if (bindingSource != null)
                if (panelListWatermark.Tag is Watermark)
                    // Виджет был выделен.
                    bindingSource.Position = bindingSource.IndexOf(panelListWatermark.Tag);
                else if (bindingSource.Position.IsClampNeq(-1, bindingSource.Count) && bindingSource.Current is Watermark)
                {
                    // Otherwise the widget of the current watermark is selected.
                    // CurrentItemChanged is then called directly so the position controls show
                    // this watermark at once.
                    var watermark = (Watermark)bindingSource.Current;
                    var ucWatermark = panelListWatermark.Controls.OfType<WUCItemWatermark>().FirstOrDefault(uc => uc.Watermark == watermark);
                    if (ucWatermark != null)
                        ucWatermark.SelectThis(ucWatermark.Watermark != null && string.IsNullOrEmpty(ucWatermark.Watermark.Text));
                    formEditorWatermarkBindingSource_CurrentItemChanged(sender, e);
                }
        }

        /// <summary>
        ///     Изменение значений текущего водяного знака.
        /// </summary>
        private void formEditorWatermarkBindingSource_CurrentItemChanged(object sender, EventArgs e)
        {
            var bindingSource = sender as BindingSource;
            if (bindingSource != null)
                if (bindingSource.Position.IsClampNeq(-1, bindingSource.Count))
                {
                    var watermark = bindingSource.Current as Watermark;
                    var isWatermarkAssigned = watermark != null;
                    udWatermarkX.Enabled = isWatermarkAssigned;
                    udWatermarkY.Enabled = isWatermarkAssigned;
                    udWatermarkW.Enabled = isWatermarkAssigned;
                    udWatermarkH.Enabled = isWatermarkAssigned;
                    trackWatermarkTransparency.Enabled = isWatermarkAssigned;

                    if (isWatermarkAssigned)
                    {
                        // The frame size is the EditTask output size if there is an EditTask, else
                        // the task's output size, else the preview picture box size. The same
                        // choice is made in every handler below that needs the frame size.
                        var task = ConversionTask.Task;
                        var currentSize = EditTask != null
                                              ? new Size(EditTask.out_reso_w, EditTask.out_reso_h)
                                              : ConversionTask == null || task == null
                                                    ? picPlayer.Size
                                                    : new Size(task.out_reso_w, task.out_reso_h);
                        var mediaBounds = new RectangleF(PointF.Empty, currentSize);
                        RectangleF watermarkBounds;
                        // An empty ReferenceSize means the fractions refer to the whole current
                        // frame.
                        if (watermark.ReferenceSize.IsEmpty)
                            watermarkBounds = mediaBounds;
                        else
                        {
                            // The reference size is fitted inside the frame at its own aspect and
                            // centred. For a 1920x1080 frame and a 1440x1080 reference, scaleX is
                            // 1.333 and scaleY is 1.0. That gives a 1440-wide band at left 240. A
                            // 1920x800 reference instead gives an 800-high band at top 140.
                            var referenceSize = watermark.ReferenceSize;
                            var scaleX = mediaBounds.Width / referenceSize.Width;
                            var scaleY = mediaBounds.Height / referenceSize.Height;
                            watermarkBounds = scaleX < scaleY
                                                  ? new RectangleF(mediaBounds.Left, mediaBounds.Top + (mediaBounds.Height - referenceSize.Height * scaleX) / 2f,
                                                                   mediaBounds.Width, referenceSize.Height * scaleX)
                                                  : new RectangleF(mediaBounds.Left + (mediaBounds.Width - referenceSize.Width * scaleY) / 2f, mediaBounds.Top,
                                                                   referenceSize.Width * scaleY, mediaBounds.Height);
                        }
                        // Fractions are scaled by the band and offset by its corner. A Left of 0.5
                        // in the 1440 band at 240 lands at pixel 960.
                        var finalRect = new RectangleF(watermark.Rectangle.Left * watermarkBounds.Width + watermarkBounds.Left,
                                                       watermark.Rectangle.Top * watermarkBounds.Height + watermarkBounds.Top,
                                                       watermark.Rectangle.Width * watermarkBounds.Width,
                                                       watermark.Rectangle.Height * watermarkBounds.Height);
                        // Writing values is bracketed by SuspendValueChanged and
                        // ResumeValueChanged(false) on each control set here. This keeps the load
                        // apart from the edit handlers, which would write the pixels back and
                        // rebase ReferenceSize.
                        udWatermarkX.SuspendValueChanged();
                        udWatermarkY.SuspendValueChanged();
                        udWatermarkW.SuspendValueChanged();
                        udWatermarkH.SuspendValueChanged();
                        trackWatermarkTransparency.SuspendValueChanged();
                        // Maximums are set before values so each value fits its range. In a
                        // 1920-wide frame, a watermark at left 960 and 400 wide allows X up to
                        // 1520 and W up to 960. Convert.ToInt64 rounds the float to the nearest
                        // integer.
                        udWatermarkX.MaxValue = checked(currentSize.Width - Convert.ToInt64(finalRect.Width));
                        udWatermarkY.MaxValue = checked(currentSize.Height - Convert.ToInt64(finalRect.Height));
                        udWatermarkW.MaxValue = checked(currentSize.Width - Convert.ToInt64(finalRect.Left));
                        udWatermarkH.MaxValue = checked(currentSize.Height - Convert.ToInt64(finalRect.Top));
                        udWatermarkX.Value = Convert.ToInt64(finalRect.Left);
                        udWatermarkY.Value = Convert.ToInt64(finalRect.Top);
                        udWatermarkW.Value = Convert.ToInt64(finalRect.Width);
                        udWatermarkH.Value = Convert.ToInt64(finalRect.Height);
                        // Transparency is copied as stored, with no scaling.
                        trackWatermarkTransparency.Value = watermark.Transparency;
                        udWatermarkX.ResumeValueChanged(false);
                        udWatermarkY.ResumeValueChanged(false);
                        udWatermarkW.ResumeValueChanged(false);
                        udWatermarkH.ResumeValueChanged(false);
                        trackWatermarkTransparency.ResumeValueChanged(false);
                    }
                }
        }

        /// <summary>
        /// Изменение позиции, затронутой внешним источником данных.
        /// </summary>
        private void formEditorWatermarkBindingSource_PositionChanged(object sender, EventArgs e)
        {
            // Position is pushed down only when this source's DataSource is itself a
            // BindingSource. Otherwise nothing happens.
            var bindingSource = sender as BindingSource;
            var targetBindingSource = bindingSource?.DataSource as BindingSource;
            if (targetBindingSource != null)
                targetBindingSource.Position = bindingSource.Position;
        }

        /// <summary>
        ///     Изменение значений UpDown-виджетов, описывающих позицию водяного знака на видео.
        /// </summary>
        private void udWatermarkRectangle_ValueChanged(object sender, DataChangedEventArgs<long> e)
        {
            // Edits apply only to a current Watermark within the checked position range.
            if (formEditorWatermarkBindingSource.Position.IsClampNeq(-1, formEditorWatermarkBindingSource.Count) && formEditorWatermarkBindingSource.Current is Watermark)
            {
                var watermark = (Watermark)formEditorWatermarkBindingSource.Current;
                var task = ConversionTask.Task;
                var currentSize = EditTask != null
                                      ? new Size(EditTask.out_reso_w, EditTask.out_reso_h)
                                      : ConversionTask == null || task == null
                                            ? picPlayer.Size
                                            : new Size(task.out_reso_w, task.out_reso_h);
                // The reference becomes the current frame below, so CurrentItemChanged fits the
                // fractions to the whole frame: they are taken of it here too.
                var editBounds = new RectangleF(PointF.Empty, currentSize);
                // The four up-downs are read as pixels of the current frame.
                var editRect = new RectangleF(Convert.ToSingle(udWatermarkX.Value),
                                              Convert.ToSingle(udWatermarkY.Value),
                                              Convert.ToSingle(udWatermarkW.Value),
                                              Convert.ToSingle(udWatermarkH.Value));
                // After an edit the reference size is the current frame. Later loads in
                // CurrentItemChanged therefore map the fractions back to the same pixels at this
                // size.
                watermark.IsSetRectangle = true;
                watermark.ReferenceSize = currentSize;
                // Pixels become fractions of the frame. In a 1920x1080 frame, X 960, Y 540, W 480
                // and H 270 become (0.5, 0.5, 0.25, 0.25). A zero-sized frame gives infinities or
                // NaN here rather than an exception.
                watermark.Rectangle = new RectangleF((editRect.Left - editBounds.Left) / editBounds.Width,
                                                     (editRect.Top - editBounds.Top) / editBounds.Height,
                                                     editRect.Width / editBounds.Width,
                                                     editRect.Height / editBounds.Height);
            }
        }

        /// <summary>
        ///     Изменение прозрачности текущего водяного знака.
        /// </summary>
        private void trackWatermarkTransparency_ValueChanged(object sender, EventArgs e)
        {
            // The sender is cast to the project's own TrackBar, named in full to keep it apart
            // from the Windows Forms TrackBar. The value goes to the current watermark unscaled.
            if (formEditorWatermarkBindingSource.Position.IsClampNeq(-1, formEditorWatermarkBindingSource.Count) && formEditorWatermarkBindingSource.Current is Watermark)
                ((Watermark)formEditorWatermarkBindingSource.Current).Transparency = ((Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar)sender).Value;
        }

        /// <summary>
        ///     Добавить выбранный файл как водяной знак.
        /// </summary>
        private void btnWatermarkAddImage_Click(object sender, EventArgs e)
        {
            // The chain opens the file dialog with the image filter and takes the first path of
            // the selection. It keeps only an existing file and at most one of them. A cancelled
            // or empty selection gives null, which File.Exists rejects, so nothing is added.
            SupportedFormats.GetImagesFilter(false)
                            .GetOpenFilePaths(false)
                            .Select(strings => strings.FirstOrDefault())
                            .Where(File.Exists)
                            .Take(1)
                            .Subscribe(file =>
                                       {
                                           // The frame size is read when the file arrives, not
                                           // when the button is clicked.
                                           var task = ConversionTask.Task;
                                           var currentSize = EditTask != null
                                                                 ? new Size(EditTask.out_reso_w, EditTask.out_reso_h)
                                                                 : ConversionTask == null || task == null
                                                                       ? picPlayer.Size
                                                                       : new Size(task.out_reso_w, task.out_reso_h);
                                           // An image watermark keeps its file path in Text. Its
                                           // ReferenceSize is the current frame.
                                           var newWatermark = new Watermark
                                                              {
                                                                  Type = Watermark.WatermarkType.Image,
                                                                  ReferenceSize = currentSize,
                                                                  Text = file
                                                              };
                                           // Inserting at 0 raises ItemAdded, which places the
                                           // widget first. MoveFirst then makes the new watermark
                                           // current.
                                           formEditorWatermarkBindingSource.Insert(0, newWatermark);
                                           formEditorWatermarkBindingSource.MoveFirst();
                                       });
        }


        /// <summary>
        ///     Добавить водяной знак на основе текста.
        /// </summary>
        private void btnWatermarkAddText_Click(object sender, EventArgs e)
        {
            var task = ConversionTask.Task;
            var currentSize = EditTask != null
                                  ? new Size(EditTask.out_reso_w, EditTask.out_reso_h)
                                  : ConversionTask == null || task == null
                                        ? picPlayer.Size
                                        : new Size(task.out_reso_w, task.out_reso_h);
            // A text watermark starts with an empty Text. This is the condition the SelectThis
            // flag tests elsewhere.
            var newWatermark = new Watermark
                               {
                                   Type = Watermark.WatermarkType.Text,
                                   ReferenceSize = currentSize,
                                   Text = String.Empty
                               };
            // The new watermark is inserted first and made current, as for an image.
            formEditorWatermarkBindingSource.Insert(0, newWatermark);
            formEditorWatermarkBindingSource.MoveFirst();
        }

        /// <summary>
        ///     Удалить выбранный водяной знак.
        /// </summary>
        private void btnWatermarkRemove_Click(object sender, EventArgs e)
        {
            // Removal raises ItemDeleted, which disposes the matching widget. The button is
            // disabled when the list is empty.
            formEditorWatermarkBindingSource.RemoveCurrent();
        }

        /// <summary>
        ///     Вверх.
        /// </summary>
        private void rpbtnWatermarkMoveUp_Click(object sender, EventArgs e)
        {
            // Moving works on ConversionTask.WatermarksSource, not on
            // formEditorWatermarkBindingSource.
            var bindingSource = ConversionTask.WatermarksSource;
            var currentPos = bindingSource.Position;
            if (currentPos.IsClampNeq(0, bindingSource.Count))
            {
                var current = bindingSource.Current;
                // The moved watermark is put in the Tag during the swap. Any CurrentChanged raised
                // by RemoveAt and Insert then puts the position back on it.
                panelListWatermark.Tag = current;
                var prevElement = bindingSource[checked(currentPos - 1)] as Watermark;
                if (prevElement != null)
                {
                    // The neighbour above is taken out and put back below. From position 2, the
                    // item at 1 moves to 2, and the current item ends at 1.
                    bindingSource.RemoveAt(checked(currentPos - 1));
                    bindingSource.Insert(currentPos, prevElement);
                }
                // The Tag is cleared after the swap, and the moved watermark's widget is selected
                // again.
                panelListWatermark.Tag = null;
                var ucWatermark = panelListWatermark.Controls.OfType<WUCItemWatermark>().FirstOrDefault(uc => uc.Watermark == (current as Watermark));
                ucWatermark?.SelectThis(ucWatermark.Watermark != null && string.IsNullOrEmpty(ucWatermark.Watermark.Text));
            }
        }

        /// <summary>
        ///     Вниз.
        /// </summary>
        private void rpbtnWatermarkMoveDown_Click(object sender, EventArgs e)
        {
            var bindingSource = ConversionTask.WatermarksSource;
            var currentPos = bindingSource.Position;
            // The upper bound is Count - 1, so the item has a neighbour below.
            if (currentPos.IsClampNeq(-1, bindingSource.Count - 1))
            {
                var current = bindingSource.Current;
                panelListWatermark.Tag = current;
                // The neighbour below is taken out and put back above. From position 1, the item
                // at 2 moves to 1, and the current item ends at 2.
                var nextElement = bindingSource[checked(currentPos + 1)] as Watermark;
                if (nextElement != null)
                {
                    bindingSource.RemoveAt(checked(currentPos + 1));
                    bindingSource.Insert(currentPos, nextElement);
                }
                // The Tag is cleared after the swap, and the moved watermark's widget is selected
                // again, as in move up.
                panelListWatermark.Tag = null;
                var ucWatermark = panelListWatermark.Controls.OfType<WUCItemWatermark>().FirstOrDefault(uc => uc.Watermark == (current as Watermark));
                ucWatermark?.SelectThis(ucWatermark.Watermark != null && string.IsNullOrEmpty(ucWatermark.Watermark.Text));
            }
        }

        #endregion

        #region Вспомогательные методы

        /// <summary>
        ///     Получить параметры субтитров для задачи.
        /// </summary>
        private SubtitleInfo GetTaskSubtitleInfo(string path)
        {
            // Font and colour come from a Tuple kept in the font button's Tag. With no tuple the
            // font is null and the colour white; otherwise Item2 passes through IfDefaultThen with
            // white.
            var currentFontInfo = btnSubtitleFontSelect.Tag as Tuple<Font, Color>;
            int result;
            var currentFont = currentFontInfo?.Item1;
            var currentColor = (currentFontInfo == null ? Color.White : currentFontInfo.Item2.IfDefaultThen(Color.White));
            var currentStyle = cmbSubtitleStyle.SelectedItem;
            // For border style "3" the style's back colour is used, for "1" its border colour, and
            // otherwise Color.Empty. Color.Empty is later replaced by black in the outline colour.
            var currentBorder = currentStyle.ParamsBorderStyle == "3"
                                    ? currentStyle.TextBackColor
                                    : currentStyle.ParamsBorderStyle == "1"
                                          ? currentStyle.TextBorderColor
                                          : Color.Empty;
            // The transparency trackbar is scaled by 2.55 and truncated: 100 gives 255 and 50
            // gives 127.
            var currentAlpha = checked((int)(trackSubtitleTransparency.Value * 2.55));
            // The code page is parsed from the charset combo's Tag and is -1 when that is not a
            // number. The outline colour is null for an empty style, while the back colour is
            // String.Empty for an empty style or no shadow colour. Colours are written in ABGR
            // form with the "&H" prefix. The font name is taken for language 1033 (English, United
            // States).
            var currentSubtitleInfo = new SubtitleInfo
                                      {
                                          subtitles_path = path,
                                          codec_page = Int32.TryParse(Convert.ToString(cmbSubtitleCharset.Tag),
                                                                         NumberStyles.Any,
                                                                         CultureInfo.InvariantCulture,
                                                                         out result)
                                                           ? result
                                                           : -1,
                                          subtitle_params = new FontParam
                                                            {
                                                                pPrimaryColour = Color.FromArgb(currentAlpha, currentColor).ToAbgrString("&H"),
                                                                pOutlineColour = currentStyle.IsEmpty
                                                                                     ? null
                                                                                     : Color.FromArgb(currentAlpha, currentBorder == Color.Empty ? Color.Black : currentBorder).ToAbgrString("&H"),
                                                                pBackColour = currentStyle.IsEmpty || currentStyle.TextShadowColor == Color.Empty
                                                                                  ? String.Empty
                                                                                  : Color.FromArgb(currentAlpha, currentStyle.TextShadowColor).ToAbgrString("&H"),
                                                                pBorderStyle = currentStyle.ParamsBorderStyle,
                                                                pOutLine = currentStyle.ParamsOutLine,
                                                                pShadow = currentStyle.ParamsShadow,
                                                                pFontname = currentFont?.FontFamily.GetName(1033),
                                                                pFontSize = currentFont == null || currentFont.Size <= 1
                                                                                ? null
                                                                                : (currentFont.Size * DpiEx.UnitToPixelFactors(currentFont.Unit).X).ToString(
                                                                                    "F8", CultureInfo.InvariantCulture),
                                                                pBold = currentFont == null ? null : currentFont.Bold ? "-1" : "0",
                                                                pItalic = currentFont == null ? null : currentFont.Italic ? "-1" : "0",
                                                                pUnderline = currentFont == null ? null : currentFont.Underline ? "-1" : "0",
                                                                pStrikeOut = currentFont == null ? null : currentFont.Strikeout ? "-1" : "0",
                                                                pAlignment = checked(2 + (rdbtnSubtitlePositionTop.Checked ? 4 : 0) + (rdbtnSubtitlePositionMiddle.Checked ? 8 : 0)).ToString(
                                                                    "D", CultureInfo.InvariantCulture),
                                                                pMarginV = trackSubtitlePosition.Value == 0 ? "4" : trackSubtitlePosition.Value.ToString(
                                                                    "D", CultureInfo.InvariantCulture)
                                                            }
                                      };

            // Font size is the font's size times the X factor for its unit, and null without a
            // font or for a size of 1 or less. The flags are "-1" for set and "0" for unset.
            // Alignment is 2, plus 4 for top or 8 for middle, so top gives "6". A vertical margin
            // of 0 is sent as "4".
            return currentSubtitleInfo;
        }

        #endregion
    }
}
