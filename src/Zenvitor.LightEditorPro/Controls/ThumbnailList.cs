/*
 * Draws a horizontal strip of video thumbnails for a media item, one cell per sampled time. A
 * change to ElementCount or ElementRange rebuilds the list of sampled times. A new list then asks
 * the media item to generate thumbnails through a 50 ms throttler. Each change in the thumbnail
 * collection invalidates the control so OnRender draws whatever images already exist.
 * Subscriptions are added on load and removed on unload, and the media item can trigger refreshes
 * by raising PropertyChanged with command-like names.
 */
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls
{
    class ThumbnailList : MediaElememtList
    {
        /// <summary>
        /// Cell width used until SetElementWidth derives one from the control's height and the
        /// item's pixel size.
        /// </summary>
        protected override double ElementWidthDefault
        {
            get
            {
                return 64;
            }
        }

        /// <summary>
        /// Captured from the thread that first touches the type;
        /// TaskScheduler.FromCurrentSynchronizationContext throws InvalidOperationException if that
        /// thread has no synchronization context.
        /// </summary>
        private static readonly TaskScheduler EventLoopScheduler;

        static ThumbnailList()
        {
            EventLoopScheduler = TaskScheduler.FromCurrentSynchronizationContext();
        }

        private Throttler thumbnailRequestThrottler;
        public ThumbnailList():base()
        {
            // Every generation request from SetGenElements goes through this throttler with a 50
            // ms interval.
            thumbnailRequestThrottler = new Throttler(TimeSpan.FromMilliseconds(50));
        }

        protected override void OnRender(DrawingContext dc)
        {
            base.OnRender(dc);
            var height = this.ActualHeight;
            var elementWidth = ElementWidth;
            var index = ElementIndices?.ToArray();
            var elements = MediaItem?.ElementThumbnails;
            if (EnabledDisplay && height > 0 && index != null && index.Any() && elements?.Any() == true)
            {
                index.ToList().ForEach(items =>
                {
                    ImageSource image;
                    // Thumbnails are keyed by the same microsecond time computed in
                    // SetElementIndices, and a time with no image yet stays blank until a later
                    // collection change redraws. Cells are placed by page Index, not by position
                    // in the array, so cell 5 starts at 5 × ElementWidth.
                    if (elements.TryGetValue(items.Time, out image) && image != null)
                    {
                        dc.DrawImage(image, new Rect(elementWidth * items.Index, 0, elementWidth, height));
                    }
                });
            }
        }
        protected override void Onloaded(object sender, RoutedEventArgs e)
        {
            base.Onloaded(sender, e);
            if (this.MediaItem != null)
            {
                this.MediaItem.PropertyChanged += MediaItem_PropertyChanged;
            }
            // The thumbnail collection is hooked only if ScrollViewer is already set at this
            // point.
            SetRedraw();
            this.SizeChanged += ThumbnailList_SizeChanged;
            RefreshThumbnail();
        }

        private void ThumbnailList_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetElementWidth();
        }

        private void ElementThumbnails_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            Invalidate();
        }

        private void ElementThumbnails_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            Invalidate();
        }

        /// <summary>
        /// These names act as commands from the media item rather than changed properties.
        /// RefreshThumbnailList only recomputes the display rectangle, while RefreshThumbnail also
        /// recomputes range and count.
        /// </summary>
        private void MediaItem_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "SetElementIndices":
                    SetElementIndices();
                    break;
                case "RefreshThumbnail":
                    RefreshThumbnail();
                    break;
                case "RefreshThumbnailList":
                    SetDisplayRectValue();
                    break;
            }
        }

        protected override void OnUnloaded(object sender, RoutedEventArgs e)
        {
            base.OnUnloaded(sender, e);
            this.SizeChanged -= ThumbnailList_SizeChanged;
            if (this.MediaItem != null)
            {
                this.MediaItem.PropertyChanged -= MediaItem_PropertyChanged;
                MediaItem.ElementThumbnails.CollectionChanged -= ElementThumbnails_CollectionChanged;
                MediaItem.ElementThumbnails.PropertyChanged -= ElementThumbnails_PropertyChanged;
            }
        }

        /// <summary>
        /// Changed count or range rebuilds the sampled times, and a new ElementIndices requests
        /// thumbnails for them.
        /// </summary>
        protected override void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.OnPropertyChanged(propertyName);
            switch (propertyName)
            {
                case "ElementIndices":
                    SetGenElements();
                    break;
                case "ElementCount":
                case "ElementRange":
                    SetElementIndices();
                    break;
            }
        }
        public void RefreshThumbnail()
        {
            SetDisplayRectValue();
            SetDisplayElementRange();
            SetDisplayElementCount();
        }
        private void SetRedraw()
        {
            if (this.ScrollViewer != null && MediaItem != null)
            {
                MediaItem.ElementThumbnails.CollectionChanged += ElementThumbnails_CollectionChanged;
                MediaItem.ElementThumbnails.PropertyChanged += ElementThumbnails_PropertyChanged;
            }
        }
        private void SetGenElements()
        {
            if (this.ScrollViewer != null && MediaItem != null && ElementIndices != null && ElementIndices.Length != 0)
            {
                // Stretched items request no thumbnails here.
                if (!MediaItem.IsStretch)
                {
                    thumbnailRequestThrottler.Throttle(async () =>
                    {
                        await MediaItem.RequestGenThumbnails(ElementIndices.Select(index => index.Time).ToArray(), CancellerLoaded.Token);
                    });
                }
            }
        }

        private void SetElementIndices()
        {
            // Start_time is divided by 1,000,000 to get seconds, and duration is scaled by Speed.
            var startValue = (MediaItem.InnerClipTime.Start_time / 1000000.0);
            var durationValue = MediaItem.Duration * MediaItem.Speed;
            var x = new { count = ElementCount, range = ElementRange, start = startValue, duration = durationValue };
            // Invalid input returns early and leaves the previous ElementIndices in place.
            if (x.count <= 0 || x.range.PageFrom > x.range.PageTo || x.duration <= 0)
            {
                return;
            }
            if (ScrollViewer.IsAncestorOf(this))
            {
                var start = TimeSpan.FromSeconds(x.start);
                var duration = TimeSpan.FromSeconds(x.duration);
                // Step is duration / count rounded to whole milliseconds (Convert.ToInt64 rounds
                // to nearest, ties to even), then converted back to ticks. With 10 s and 4 cells,
                // 100,000,000 ticks / 10 / 4 / 1000 = 2500 ms, so the step is 25,000,000 ticks.
                var stepTS = TimeSpan.FromTicks(Convert.ToInt64(duration.Ticks / 10.0 / x.count / 1000) * 1000 * 10);
                // Negative page indices are dropped, Time is in microseconds, and TakeWhile stops
                // at the first time at or past the end. With start 0, the 2.5 s step and pages
                // 0..5, times are 0, 2,500,000, 5,000,000 and 7,500,000. Page 4 gives 10,000,000,
                // which is not below the end, so four indices result.
                ElementIndices = Enumerable.Range(x.range.PageFrom, x.range.PageTo - x.range.PageFrom + 1).Where(i => i >= 0).Select(i => new ElementIndex
                {
                    Index = i,
                    Time = Convert.ToInt64((start.Ticks + (stepTS.Ticks * i)) / 10.0)
                }).TakeWhile(index => index.Time < (start.Ticks + duration.Ticks) / 10.0).ToArray();
            }
            else
            {
                // A control outside the scroll viewer samples no cells.
                ElementIndices = new ElementIndex[0];
            }
        }

        private void SetElementWidth()
        {
            if (this.ScrollViewer != null && MediaItem != null)
            {

                var h = this.ActualHeight;
                var s = MediaItem.PixelSize;
                if (ScrollViewer.IsAncestorOf(this))
                {
                    // Width keeps the item's aspect ratio at the control's height: 36 px high with
                    // 1920x1080 gives 64.
                    ElementWidth = h * s.Width / s.Height;
                }
            }
        }
    }
}
