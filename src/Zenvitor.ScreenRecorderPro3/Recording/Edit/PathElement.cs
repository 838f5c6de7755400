/*
 * Base for freehand strokes. Mouse moves append points to the current sub-path and skip points too
 * close to the last one. Holding Shift draws a straight segment from an anchor, snapped to
 * horizontal, vertical or 45 degrees, and releasing Shift starts a new sub-path at the segment's
 * end. GetPathes turns each sub-path into chained cubic Bezier segments with straight connectors
 * between sub-paths, and mouse-up sets Left, Top, Width and Height to the box around all points.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit {
    public abstract class PathElement : EditElement {
        protected Point? ShiftDownPoint { get; private set; }
        protected Point? ShiftCurrentPoint { get; private set; }
        protected bool BeSmooth { get; set; }

        /// <summary>
        /// This index is always valid because pathPoints starts with one list and the shown code
        /// only ever adds lists.
        /// </summary>
        private List<Point> LastestPoints {
            get {
                return pathPoints[pathPoints.Count - 1];
            }
        }

        List<List<Point>> pathPoints = new List<List<Point>>() { // 最终绘制的是多个Path的合成
            new List<Point>()
        };

        public PathElement() {
        }

        public override void HandleDrawingMouseDown(Point pt) {
            LastestPoints.Add(pt);
        }

        public override void HandleDrawingMouseMove(Point pt) {
            if (LastestPoints.Count == 0) {
                LastestPoints.Add(pt);
                return;
            }

            Point last = LastestPoints[LastestPoints.Count - 1];
            // BeSmooth is read only here: from (0,0), the point (3,3) at distance 4.24 passes the
            // smooth threshold of 4, and (2,2) at 2.83 does not.
            if (Distance2D(last.X, last.Y, pt.X, pt.Y) > (BeSmooth ? 4 : 1)) {
                LastestPoints.Add(pt);
            }
        }

        public void HandleDrawingMouseMove(Point pt, bool shiftIsDown) {
            if (shiftIsDown) {
                // The first Shift move sets the anchor and also records it as a path point, so the
                // straight segment starts on the stroke.
                if (ShiftDownPoint == null) {
                    ShiftDownPoint = pt;
                    LastestPoints.Add(pt);
                } else {
                    CalcPathToLine((Point)ShiftDownPoint, pt);
                }
            } else if (ShiftDownPoint != null && ShiftCurrentPoint != null) {
                // Releasing Shift commits the segment by starting a new sub-path at its snapped
                // end; GetPathes then draws the anchor-to-end line as the connector between the
                // two sub-paths.
                pathPoints.Add(new List<Point>());
                LastestPoints.Add((Point)ShiftCurrentPoint);
                ShiftDownPoint = null;
                ShiftCurrentPoint = null;
            } else {
                // If Shift was pressed but no snapped end exists yet, the anchor stays set and
                // this move is handled as freehand.
                HandleDrawingMouseMove(pt);
            }
        }

        public override void HandleDrawingMouseUp(Point pt) {
            // Bounds are taken from all sub-paths.
            double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
            foreach (var path in pathPoints) {
                foreach (var v in path) {
                    minX = v.X < minX ? v.X : minX;
                    maxX = v.X > maxX ? v.X : maxX;
                    minY = v.Y < minY ? v.Y : minY;
                    maxY = v.Y > maxY ? v.Y : maxY;
                }
            }
            Left = minX;
            Top = minY;
            Width = maxX - minX;
            Height = maxY - minY;
        }

        protected List<PathGeometry> GetPathes() {
            var result = new List<PathGeometry>();
            for (int index = 0; index < pathPoints.Count; index++) {
                result.Add(CalcPathToBezier(pathPoints[index]));

                // The connector joins the last point of the previous sub-path to the first point
                // of this one, and is skipped when either sub-path is empty.
                if (index > 0 && pathPoints[index].Count > 0 && pathPoints[index - 1].Count > 0) {
                    PathGeometry pg = new PathGeometry();
                    List<Point> currentPoints = pathPoints[index];
                    List<Point> lastPoints = pathPoints[index - 1];
                    pg.AddGeometry(new LineGeometry(lastPoints[lastPoints.Count - 1], currentPoints[0]));
                    result.Add(pg);
                }
            }
            return result;
        }

        // 计算两点(x1, y1),(x2, y2)之间举例
        private static double Distance2D(double x1, double y1, double x2, double y2) {
            double x = Math.Pow((x2 - x1), 2);
            double y = Math.Pow((y2 - y1), 2);
            return Math.Sqrt(x + y);
        }

        private void CalcPathToLine(Point sdpt, Point pt) {
            double offsetx = Math.Abs(pt.X - sdpt.X);
            double offsety = Math.Abs(pt.Y - sdpt.Y);
            // tan 22.5° ≈ 0.414 splits the directions: from anchor (0,0), the point (10,3) snaps
            // to (10,0), (3,10) snaps to (0,10), and (10,8) snaps to the diagonal (10,10).
            if (offsetx > 0 && offsety / offsetx < Math.Tan(22.5 * Math.PI / 180)) {
                pt.Y = sdpt.Y;
            }
            else if (offsety > 0 && offsetx / offsety < Math.Tan(22.5 * Math.PI / 180)) {
                pt.X = sdpt.X;
            } else {
                bool isup = pt.Y > sdpt.Y;
                pt.Y = sdpt.Y + Math.Abs(pt.X - sdpt.X) * (isup ? 1 : -1);
            }

            ShiftCurrentPoint = pt;
        }
        
        private PathGeometry CalcPathToBezier(List<Point> points) {
            var pts = new List<Point>(points);
            PathFigure pf = new PathFigure();
            pf.StartPoint = pts[0];

            List<Point> controlPoints = new List<Point>();
            for (int k = 0; k < pts.Count; k++) {
                controlPoints.AddRange(this.GetControlPoints(pts, k));
            }

            // Segment i uses the second control point of point i-1 and the first of point i, so n
            // points give n-1 segments and a single point gives a figure with no segments.
            for (int i = 1; i < pts.Count; i++) {
                var bs = new BezierSegment(controlPoints[(i * 2) - 1], controlPoints[i * 2], pts[i], true);
                bs.IsSmoothJoin = true;
                pf.Segments.Add(bs);
            }

            return new PathGeometry(new PathFigureCollection() { pf });
        }

        public List<Point> GetControlPoints(List<Point> list, int n) {
            List<Point> pts = new List<Point>();
            pts.Add(new Point());
            pts.Add(new Point());

            if (n == 0) {
                pts[0] = list[0];
            } else {
                pts[0] = Average(list[n - 1], list[n]);
            }

            if (n == list.Count - 1) {
                pts[1] = list[list.Count - 1];
            } else {
                pts[1] = Average(list[n], list[n + 1]);
            }

            // The two neighbour-edge midpoints are shifted together by D so that their midpoint
            // falls on list[n], then each is placed at 60% of its distance from list[n]. For
            // (0,0),(10,0),(10,10) at n=1 this gives (8.5,-1.5) and (11.5,1.5).
            Point A, B, C;
            A = pts[0];
            B = pts[1];
            C = Average(A, B);
            Point D = this.Sub(list[n], C);    // 偏移量
            // 控制点1
            A = this.Add(A, D);
            pts[0] = this.Mul(A, list[n], 0.6);
            // 控制点2
            B = this.Add(B, D);
            pts[1] = this.Mul(B, list[n], 0.6);

            return pts;
        }

        public Point Average(Point x, Point y) {
            return new Point((x.X + y.X) / 2, (x.Y + y.Y) / 2);
        }

        public Point Add(Point x, Point y) {
            return new Point(x.X + y.X, x.Y + y.Y);
        }

        public Point Sub(Point x, Point y) {
            return new Point(x.X - y.X, x.Y - y.Y);
        }

        public Point Mul(Point x, Point y, double d) // 缩放
        {
            // Returns y + (x - y) * d, the point d of the way from y toward x.
            Point pt = this.Sub(x, y);
            pt = new Point(pt.X * d, pt.Y * d);
            pt = this.Add(y, pt);
            return pt;
        }
    }
}
