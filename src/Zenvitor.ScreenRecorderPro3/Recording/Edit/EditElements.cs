/*
 * Holds the shapes drawn in the editor and builds the arrow shape. ElementsList passes drawing and
 * mouse events to every element in list order and finds which element owns a hit DrawingVisual.
 * ArrowElement takes its width and colour from EditConfig when created, rebuilds its path geometry
 * when its bounds or LineWidth change, rebuilds its brushes when LineColor changes, and renders
 * that geometry into its Visual on Draw.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    public class ElementsList : List<EditElement>
    {
        public void Draw()
        {
            this.ForEach(element => element.Draw());
        }

        /// <summary>
        /// Every element receives the event, not only the one under the point.
        /// </summary>
        public void OnMouseLeftDown(double x, double y)
        {
            this.ForEach(element => element.OnParentMouseLeftDown(x, y));
        }

        public void OnMouseMove(double x, double y)
        {
            this.ForEach(element => element.OnParentMouseMove(x, y));
        }

        public void OnMouseLeftUp(double x, double y)
        {
            this.ForEach(element => element.OnParentMouseLeftUp(x, y));
        }

        public void DeSelect()
        {
            this.ForEach(element => element.Selected = false);
        }

        /// <summary>
        /// Returns the first element whose Visual is the given one, or null for a null visual or
        /// when no element owns it.
        /// </summary>
        public EditElement FindVisualOwner(DrawingVisual visual)
        {
            if (visual != null)
                return this.Find(element => element != null && element.Visual == visual);
            else
                return null;
        }
    }

    public class ArrowElement : EditElement
    {
        public ArrowElement()
            : base()
        {
            // The fields are seeded with the current EditConfig values, so later EditConfig
            // changes do not reach an existing arrow through these calls.
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("LineColor", EditConfig.LineColor);
            UpdateColor();

            this.CanMove = true;
            // Moving or resizing the element raises these property names, and the handler below
            // rebuilds the path from the new bounds.
            this.PropertyChanged += OnPropertyChanged;
        }

        Brush fillBrush;
        Pen borderPen;
        PathGeometry arrowPath;

        public override void Draw()
        {
            // Nothing is drawn until UpdateArrowPath has produced a path.
            if (arrowPath != null)
            {
                // RenderOpen replaces whatever the visual held before, so each Draw shows only the
                // current arrow.
                using (DrawingContext drawingContext = Visual.RenderOpen())
                {
                    drawingContext.DrawGeometry(fillBrush, borderPen, arrowPath);
                }
            }
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "Left":
                case "Top":
                case "Width":
                case "Height":
                    UpdateArrowPath();
                    break;
            }
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);
            switch (fieldName)
            {
                case "LineColor":
                    UpdateColor();
                    break;

                case "LineWidth":
                    UpdateArrowPath();
                    break;
            }
        }

        private void UpdateColor()
        {
            Color color = Colors.Red;
            // Red is kept when the LineColor field cannot be read.
            this.GetFieldValueAs("LineColor", ref color);

            fillBrush = new SolidColorBrush(color);
            borderPen = new Pen(fillBrush, 1);
        }

        private void UpdateArrowPath()
        {
            // The arrow runs from (Left, Top) to (Right, Bottom), so its length is the diagonal of
            // the element's bounds.
            double length = Math.Sqrt(Width * Width + Height * Height);
            if (length < 2)
            {
                // Arrows shorter than 2 keep their previous path, or none at all.
                return;
            }
            int width = 2;
            if (!this.GetFieldValueAs("LineWidth", ref width))
            {
                return;
            }
            // The head depth is three times LineWidth but at least 10, and it is cut to the whole
            // length for short arrows.
            double h = (width * 3) > 10 ? (width * 3) : 10;
            if (length < h)
            {
                h = length;
            }

            Point start = new Point(Left, Top);
            Point end = new Point(Right, Bottom);
            Point[] points = new Point[6];
            points[0] = start;
            points[3] = end;
            // Points 2 and 4 are the head's back corners, h back from the tip and h/2 to each
            // side. Example: start (0,0), end (100,0), LineWidth 8 give h 24 and corners (76,12)
            // and (76,-12).
            points[2] = new Point(
                points[3].X - h / length / 2 * (2 * points[3].X - 2 * points[0].X - points[0].Y + points[3].Y),
                points[3].Y - h / length / 2 * (2 * points[3].Y - 2 * points[0].Y + points[0].X - points[3].X));
            points[4] = new Point(
                points[3].X - h / length / 2 * (2 * points[3].X - 2 * points[0].X + points[0].Y - points[3].Y),
                points[3].Y - h / length / 2 * (2 * points[3].Y - 2 * points[0].Y - points[0].X + points[3].X));
            // Points 1 and 5 sit a quarter of the way in from each corner, so the body narrows
            // from h/2 wide at the head to a point at the start; in the example they are (76,6)
            // and (76,-6).
            points[1] = new Point(points[2].X + (points[4].X - points[2].X) / 4, points[4].Y + (points[2].Y - points[4].Y) * 3 / 4);
            points[5] = new Point(points[2].X + (points[4].X - points[2].X) * 3 / 4, points[4].Y + (points[2].Y - points[4].Y) / 4);

            PathFigure arrowFig = new PathFigure();
            arrowFig.StartPoint = points[0];
            // The figure goes start, body edge, head corner, tip, head corner, body edge; filling
            // closes it back to the start.
            for (int i = 1; i < 6; i++)
                arrowFig.Segments.Add(new LineSegment(points[i], false));

            PathFigureCollection collection = new PathFigureCollection();
            collection.Add(arrowFig);

            arrowPath = new PathGeometry(collection);
        }
    }
}
