using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Zenvitor.LightEditorPro.Infrastructure.Extension;
using Zenvitor.Media.Editing.Model;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// A strip of elements (thumbnails) over a media item, laid out at ElementWidth each. Only the
    /// page of elements inside the ScrollViewer's viewport (ElementRange) is asked for, and the
    /// strip redraws as the viewer scrolls.
    /// </summary>
    abstract class MediaElememtList : FrameworkElement, INotifyPropertyChanged
    {
        public static readonly DependencyProperty MediaItemProperty =
            DependencyProperty.Register("MediaItem", typeof(VideoItem), typeof(MediaElememtList), new PropertyMetadata(null, (d, e) => ((MediaElememtList)d).OnPropertyChanged(nameof(MediaItem))));

        public static readonly DependencyProperty EnabledDisplayProperty =
            DependencyProperty.Register("EnabledDisplay", typeof(bool), typeof(MediaElememtList), new PropertyMetadata(true, (d, e) => ((MediaElememtList)d).Invalidate()));

        private double elementWidth;
        private int elementCount;
        private (int PageFrom, int PageTo) elementRange;
        private ElementIndex[] elementIndices;
        private Rect displayRect;

        protected MediaElememtList()
        {
            Loaded += Onloaded;
            Unloaded += OnUnloaded;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public VideoItem MediaItem { get { return (VideoItem)GetValue(MediaItemProperty); } set { SetValue(MediaItemProperty, value); } }

        public bool EnabledDisplay { get { return (bool)GetValue(EnabledDisplayProperty); } set { SetValue(EnabledDisplayProperty, value); } }

        /// <summary>The width of one element before the strip's height is known.</summary>
        protected abstract double ElementWidthDefault { get; }

        public double ElementWidth
        {
            get { return elementWidth > 0 ? elementWidth : ElementWidthDefault; }
            set { if (elementWidth != value) { elementWidth = value; OnPropertyChanged(); SetDisplayElementCount(); SetDisplayElementRange(); } }
        }

        /// <summary>Elements that fit on the whole strip.</summary>
        public int ElementCount
        {
            get { return elementCount; }
            private set { if (elementCount != value) { elementCount = value; OnPropertyChanged(); } }
        }

        /// <summary>The elements inside the viewport, first and last.</summary>
        public (int PageFrom, int PageTo) ElementRange
        {
            get { return elementRange; }
            private set { if (!elementRange.Equals(value)) { elementRange = value; OnPropertyChanged(); } }
        }

        public ElementIndex[] ElementIndices
        {
            get { return elementIndices; }
            protected set { elementIndices = value; OnPropertyChanged(); Invalidate(); }
        }

        /// <summary>The scroll viewer the strip lies in (its nearest ancestor one).</summary>
        public ScrollViewer ScrollViewer { get; private set; }

        /// <summary>Cancelled when the strip is unloaded, so pending thumbnail work stops.</summary>
        protected CancellationTokenSource CancellerLoaded { get; private set; } = new CancellationTokenSource();

        protected virtual void Onloaded(object sender, RoutedEventArgs e)
        {
            if (CancellerLoaded.IsCancellationRequested)
                CancellerLoaded = new CancellationTokenSource();
            ScrollViewer = this.FindVisualAncestorByType<ScrollViewer>();
            if (ScrollViewer != null)
                ScrollViewer.ScrollChanged += ScrollViewer_ScrollChanged;
        }

        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            SetDisplayRectValue();
            SetDisplayElementRange();
        }

        protected virtual void OnUnloaded(object sender, RoutedEventArgs e)
        {
            CancellerLoaded.Cancel();
            if (ScrollViewer != null)
                ScrollViewer.ScrollChanged -= ScrollViewer_ScrollChanged;
        }

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        protected override void OnRender(DrawingContext dc)
        {
            base.OnRender(dc);
            dc.DrawRectangle(Brushes.Transparent, null, new Rect(RenderSize));
        }

        public void Invalidate()
        {
            if (Dispatcher.CheckAccess()) InvalidateVisual();
            else Dispatcher.BeginInvoke(new Action(InvalidateVisual));
        }

        /// <summary>The part of the strip visible in the viewport, in strip coordinates.</summary>
        protected void SetDisplayRectValue()
        {
            if (ScrollViewer == null || !ScrollViewer.IsAncestorOf(this)) return;
            var topLeft = ScrollViewer.TransformToDescendant(this).Transform(new Point(0, 0));
            displayRect = Rect.Intersect(new Rect(topLeft, new Size(ScrollViewer.ViewportWidth, ScrollViewer.ViewportHeight)), new Rect(0, 0, ActualWidth, ActualHeight));
            Invalidate();
        }

        protected void SetDisplayElementRange()
        {
            if (displayRect.IsEmpty || ElementWidth <= 0) return;
            ElementRange = ((int)Math.Floor(displayRect.Left / ElementWidth), (int)Math.Ceiling(displayRect.Right / ElementWidth));
        }

        protected void SetDisplayElementCount()
        {
            if (ElementWidth > 0)
                ElementCount = (int)Math.Ceiling(ActualWidth / ElementWidth);
        }
    }
}
