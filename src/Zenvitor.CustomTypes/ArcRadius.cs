namespace Zenvitor.CustomTypes
{
    /// <summary>
    /// Corner radii in whole pixels. It converts to <see cref="ArcRadiusF"/> wherever that is
    /// expected.
    /// </summary>
    public struct ArcRadius
    {
        public static readonly ArcRadius Empty = new ArcRadius();

        public ArcRadius(int all)
        {
            LeftTop = RightTop = LeftBottom = RightBottom = all;
        }

        public int LeftTop { get; }
        public int RightTop { get; }
        public int LeftBottom { get; }
        public int RightBottom { get; }

        public static implicit operator ArcRadiusF(ArcRadius radius)
        {
            return new ArcRadiusF(radius.LeftTop, radius.RightTop, radius.LeftBottom, radius.RightBottom);
        }
    }
}
