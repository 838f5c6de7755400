/*
 * A small handle form that raises MouseDownMoving whenever the pointer moves to a new spot while a
 * button is held on it. A listener then calls CalculateNewRegion to get a rectangle shifted by the
 * total drag distance, kept inside the combined screen bounds. Positions are stored in screen
 * coordinates, so moving the handle itself during the drag does not skew the offset.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using Zenvitor.Utils.ScreenRecorder.BaseForms;

namespace Zenvitor.Utils.ScreenRecorder
{
	public partial class RecRegionMovingForm : BaseForm
	{
		public RecRegionMovingForm()
		{
			InitializeComponent();

            BackgroundImage = ResMgr.Table.RegionMovingSizeAll;
		}

	    /// <summary>
	    /// The screen point of the press. Offsets are measured from here rather than from the last
	    /// move, so CalculateNewRegion must be given the region as it was at the press, or earlier
	    /// movement is applied twice.
	    /// </summary>
	    private Point MouseDownPosition
	    {
	        get; set;
	    }

	    private Point MouseCurPosition
	    {
	        get; set;
	    }

        bool mousIsDown = false;



        public event EventHandler MouseDownMoving = delegate { };

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            mousIsDown = true;

            MouseDownPosition = PointToScreen(e.Location);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            // Comparing with the previous position stops move messages that carry no actual
            // movement from raising the event.
            Point lastPosition = MouseCurPosition;
            MouseCurPosition = PointToScreen(e.Location);

            if (mousIsDown && MouseCurPosition != lastPosition)
            {
                MouseDownMoving(this, EventArgs.Empty);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            mousIsDown = false;
        }

        /// <summary>
        /// Shifts the region by the total drag offset, then pulls it back inside the all-screen
        /// bounds. For example, a region (100,100,400,300) with bounds (0,0,1920,1080), dragged
        /// from (500,500) to (300,450), gets an offset of (-200,-50). That places it at (-100,50),
        /// and clamping the X coordinate gives (0,50,400,300).
        /// </summary>
        public Rectangle CalculateNewRegion(Rectangle startRegion)
	    {
            Rectangle region;
            Point dragLocation;
            Rectangle allScreenBounds;
            var moveSizeOffsetX = (MouseCurPosition.X - MouseDownPosition.X);
	        var moveSizeOffsetY = (MouseCurPosition.Y - MouseDownPosition.Y);
            region = startRegion;
            dragLocation = new Point(region.X + moveSizeOffsetX, region.Y + moveSizeOffsetY);

            allScreenBounds = ScreenProcessor.GetAllScreenBounds();
            if (dragLocation.X < allScreenBounds.X)
            {
                dragLocation.X = allScreenBounds.X;
            }
            else if (dragLocation.X + region.Width > allScreenBounds.Right)
            {
                dragLocation.X = allScreenBounds.Right - region.Width;
            }

            if (dragLocation.Y < allScreenBounds.Y)
            {
                dragLocation.Y = allScreenBounds.Y;
            }
            else if (dragLocation.Y + region.Height > allScreenBounds.Bottom)
            {
                dragLocation.Y = allScreenBounds.Bottom - region.Height;
            }

            return new Rectangle(dragLocation, region.Size);
        }
	}
}
