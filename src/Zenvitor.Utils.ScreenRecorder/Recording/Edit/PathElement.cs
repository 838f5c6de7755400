/*
 * Base for freehand strokes. Mouse-down starts the stroke, and each move appends a line segment to
 * freehandPath as a live preview while sampling points at least 2 pixels apart. Mouse-up smooths
 * the samples into a Bezier spline that replaces freehandPath, then sets the element's Location
 * and Size from its bounds.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public abstract class PathElement : EditElement
    {
        protected bool isRecalculated = false;

        protected GraphicsPath freehandPath = new GraphicsPath();

        //point array for recalculating the path
        private List<Point> pathPoints = new List<Point>();
        private static readonly float[] POINT_OFFSET = new float[]{ 0.5f, 0.25f, 0.75f };

        private Point lastMouse = Point.Empty;
        private Rectangle myBounds = Rectangle.Empty;

        public override void HandleDrawingMouseDown(Point pt)
        {
            lastMouse = pt;
            pathPoints.Add(lastMouse);
        }

        public override void HandleDrawingMouseMove(Point pt)
        {
            // HandleDrawingMouseDown must run first; with no points this index is -1 and throws.
            Point lastPt = pathPoints[pathPoints.Count - 1];
            if (Distance2D(lastPt.X, lastPt.Y, pt.X, pt.Y) >= 2)
            {
                pathPoints.Add(new Point(pt.X, pt.Y));
            }
            // Distance2D truncates, so a threshold of 1 passes for any change of integer position.
            if (Distance2D(lastMouse.X, lastMouse.Y, pt.X, pt.Y) >= 1)
            {
                freehandPath.AddLine(lastMouse, new Point(pt.X, pt.Y));
                lastMouse = new Point(pt.X, pt.Y);
            }
        }

        public override void HandleDrawingMouseUp(Point pt)
        {
            if (Distance2D(lastMouse.X, lastMouse.Y, pt.X, pt.Y) >= 1)
            {
                pathPoints.Add(new Point(pt.X, pt.Y));
                myBounds = Rectangle.Round(freehandPath.GetBounds());
            }
            RecalculatePath();
            Location = myBounds.Location;
            Size = myBounds.Size;
        }

        /// <summary>
        /// The hash follows the path object, which RecalculatePath replaces, so it changes at
        /// mouse-up.
        /// </summary>
        public override int GetHashCode()
        {
            return freehandPath.GetHashCode();
        }

        //recaluculate the path using beziers, points will be distributed uniformly through the path
        private void RecalculatePath()
        {
            isRecalculated = true;
            if (freehandPath != null)
            {
                freehandPath.Dispose();
            }
            freehandPath = new GraphicsPath();
            // Padding example: 5 points give remainder 1, so point 2 is duplicated at index 2 (6
            // points), then point 1 at index 1 (7 points), and (7 - 1) % 3 is 0.
            if (pathPoints.Count >= 3)
            {
                int count = 0;
                //(self.size - 1) % 3 must be zero for a bezier spline
                while ((pathPoints.Count - 1) % 3 != 0)
                {
                    pathPoints.Insert((int)(pathPoints.Count * POINT_OFFSET[count]), pathPoints[(int)(pathPoints.Count * POINT_OFFSET[count++])]);
                }
                freehandPath.AddBeziers(pathPoints.ToArray());
            }
            else if (pathPoints.Count == 2)
            {
                freehandPath.AddLine(pathPoints[0], pathPoints[1]);
            }
            myBounds = Rectangle.Round(freehandPath.GetBounds());
        }
        
        /// <summary>
        /// Truncated Euclidean distance: (0,0) to (1,1) is 1.41, returned as 1.
        /// </summary>
        private static int Distance2D(int x1, int y1, int x2, int y2)
        {
            double distX = Math.Pow(x2 - x1, 2);
            double distY = Math.Pow(y2 - y1, 2);
            return (int)Math.Sqrt(distX + distY);
        }
    }
}
