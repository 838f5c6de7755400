/*
 * Models a still image on the video track and turns it into a one-entry video track for the native
 * timeline. GenerateTimeLine fits the image's pixel size to the output, places it centred through
 * GetRect, and writes the placement as fractions of the output. BuildMosaicStruct and
 * BuildMosaicContextStruct pack the mosaic rectangles into fixed 16-slot arrays. The built
 * VideoContext is also stored on the item. Angle feeds both the native rotation field and the
 * placement, where odd multiples of 90 swap width and height.
 */
namespace Zenvitor.Media.Editing.Model
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using Newtonsoft.Json;
    using Zenvitor.Media.Editing.Extension;

    /// <summary>
    /// A still-image clip on the video track. MosaicRects is excluded from JSON and starts as an
    /// empty list.
    /// </summary>
    public class VideoImageItem : VideoTrackBaseItem
    {
        [JsonIgnore]
        public List<Rect> MosaicRects { get; set; } = new List<Rect>();

        public System.Drawing.RotateFlipType RotateFlip { get; set; } = System.Drawing.RotateFlipType.RotateNoneFlipNone;

        public double Angle { get; set; }

        /// <summary>
        /// The pixel size comes from the attached description; without a description it is 0 by 0.
        /// </summary>
        public Size PixelSize
        {
            get
            {
                if (this.DescriptionBase != null)
                {
                    return new Size(this.DescriptionBase.Width, this.DescriptionBase.Height);
                }

                return new Size(0, 0);
            }
        }

        public VideoImageItem()
        {
        }

        public VideoImageItem(DescriptionVideo descriptionFile)
            : this()
        {
            this.DescriptionBase = descriptionFile;
            this.MosaicRects = new List<Rect>();
        }

        /// <summary>
        /// Builds the full-preview timeline for this item through GenerateTimeLine.
        /// </summary>
        public override TimeLine ToTimeLine(Size size, TimeLine timeLine, bool isTrackMuted = false, bool isOutput = false)
        {
            return this.GenerateTimeLine(PreviewType.Full, size, timeLine, isTrackMuted);
        }

        protected TimeLine GenerateTimeLine(PreviewType previewType, Size size, TimeLine timeLine, bool isTrackMuted = false)
        {
            // 如果之前的视频超出当前预览，需要先放缩
            Size pixelSize = this.PixelSize;
            // An image larger than the output in either direction is first passed through Scale
            // against the output size. A smaller image keeps its pixel size here.
            if (pixelSize.Width > size.Width || pixelSize.Height > size.Height)
            {
                pixelSize = pixelSize.Scale(size);
            }

            var path = System.IO.Path.GetFullPath(this.FileName);

            // Non-full previews first set up the native timeline with the frame rate and output
            // size. The full preview only resets the filter parameters.
            if (previewType != PreviewType.Full)
            {
                MediaLib.TimelineSet((int)this.FrameRate, (int)size.Width, (int)size.Height, 0, 0, 0, false, "");
            }
            else
            {
                MediaLib.ResetFilterParamenter();
            }

            var vc = new VideoContext
            {
                header = new MediaHeader
                {
                    path = path,
                    start = 0,
                    end = this.InnerClipTime.Clip_duration / 1000000f,
                    externangle = Convert.ToInt32(this.Angle),
                    speed = 1
                }
            };

            // Both branches compute the rectangle the same way. Non-full previews only zero
            // externangle, so the header drops the rotation while the placement still uses Angle.
            if (previewType == PreviewType.Full)
            {
                Size reSize = pixelSize;
                var rect = this.GetRect(reSize, size, this.Angle, false);
                // The rectangle becomes fractions of the output. For a 1920x1080 output and a rect
                // of (240,0,1440,1080), left is 0.125, right 0.875, top 0 and bottom 1.
                vc.rect = new RECTF()
                {
                    left = (float)(rect.Left / size.Width),
                    right = (float)((rect.Left + rect.Width) / size.Width),
                    top = (float)(rect.Top / size.Height),
                    bottom = (float)((rect.Top + rect.Height) / size.Height)
                };
            }
            else
            {
                vc.header.externangle = 0;
                var reSize = pixelSize;
                var rect = this.GetRect(reSize, size, this.Angle, false);
                vc.rect = new RECTF()
                {
                    left = (float)(rect.Left / size.Width),
                    right = (float)((rect.Left + rect.Width) / size.Width),
                    top = (float)(rect.Top / size.Height),
                    bottom = (float)((rect.Top + rect.Height) / size.Height)
                };
            }

            vc.rotateFlip = this.RotateFlip;

            vc.mosaic = this.BuildMosaicStruct();
            vc.mosaicCtx = this.BuildMosaicContextStruct();

            // Sixteen zoom slots are allocated with default values. The video track is replaced by
            // a one-element array, so any earlier contexts on timeLine are dropped.
            vc.zooms = new ZoomContext[16];
            timeLine.VideoTrack = new VideoContext[1] { vc };
            this.VideoContext = vc;

            return timeLine;
        }

        /// <summary>
        /// Centres videoSize inside trackSize, swapping width and height first when the angle is
        /// not a multiple of 180. For example, a 1000x500 image at 90 degrees becomes 500x1000; if
        /// Scale fits that to 540x1080 in a 1920x1080 track, X is (1920-540)/2 = 690 and Y is 0.
        /// </summary>
        public Rect GetRect(Size videoSize, Size trackSize, double angle, bool hasCrop)
        {
            Rect originRect = new Rect(0, 0, 1, 1);

            if (angle % 180 != 0)
            {
                videoSize = videoSize.ReverseSize();
            }

            Size resultPree = videoSize.Scale(trackSize);
            originRect.X = (trackSize.Width - resultPree.Width) / 2;
            originRect.Y = (trackSize.Height - resultPree.Height) / 2;
            originRect.Width = resultPree.Width;
            originRect.Height = resultPree.Height;

            // When cropping and the image fills the track exactly, 1e-08 is added to the width and
            // height, so the result is no longer exactly the full track.
            if (hasCrop && originRect.X == 0 && originRect.Y == 0 && originRect.Width == trackSize.Width
                && originRect.Height == trackSize.Height)
            {
                // 浮点数
                originRect = new Rect(0, 0, originRect.Width + 1e-08, originRect.Height + 1e-08);
            }

            return originRect;
        }

        /// <summary>
        /// Mosaic rectangles in image pixels become fractions of PixelSize. Only the first 16 are
        /// kept, and unused slots stay zero. On a 1000x500 image, a rect of (100,50,200,100) gives
        /// left 0.1, right 0.3, top 0.1 and bottom 0.3.
        /// </summary>
        public RECTF[] BuildMosaicStruct()
        {
            RECTF[] mosaicStruct = new RECTF[16];
            Size outputSize = this.PixelSize;
            // Throws if MosaicRects has been set to null.
            if (this.MosaicRects.Count() > 0)
            {
                var rects = this.MosaicRects.Select(rect => new RECTF
                {
                    left = (float)(rect.Left / outputSize.Width),
                    right = (float)((rect.Left + rect.Width) / outputSize.Width),
                    top = (float)(rect.Top / outputSize.Height),
                    bottom = (float)((rect.Top + rect.Height) / outputSize.Height),
                }).ToArray();

                for (int i = 0; i < rects.Length && i < 16; i++)
                {
                    mosaicStruct[i] = rects[i];
                }
            }
            return mosaicStruct;
        }

        /// <summary>
        /// Pairs with BuildMosaicStruct: count is capped at 16 to match its slots, and each used
        /// slot gets mod 0, degree 100 and alpha 100.
        /// </summary>
        public MosaicContext BuildMosaicContextStruct()
        {
            int count = this.MosaicRects.Count;
            int mod = 0;
            int degree = 100;
            float alpha = 100;
            int len = count > 16 ? 16 : count;

            MosaicContext mosaicContext = new MosaicContext(true);
            mosaicContext.count = len;
            for (int i = 0; i < len; i++)
            {
                mosaicContext.mod[i] = mod;
                mosaicContext.degree[i] = degree;
                mosaicContext.alpha[i] = alpha;
            }

            return mosaicContext;
        }
    }
}
