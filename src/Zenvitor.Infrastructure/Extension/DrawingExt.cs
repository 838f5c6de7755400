/*
 * Extension helpers for System.Drawing geometry: they compose and difference RotateFlipType values
 * as entries of an eight-element table, scale points, sizes, rectangles and WinForms Padding by
 * per-axis factors, map a rectangle from one container size to another, and cut a centred crop of
 * a given aspect ratio. The methods keep no state between calls. Each Scale overload converts its
 * int-based Rectangle or Size arguments to float types, and they all end in one
 * RectangleF/SizeF/SizeF version that does the arithmetic. Crop writes into the caller's Rectangle
 * through a ref receiver and reports bad input with -1 and a log entry instead of an exception.
 * The RotateFlipType methods throw ArgumentOutOfRangeException for values outside their table.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Infrastructure.Utility;

namespace Zenvitor.Infrastructure.Extension
{
    /// <summary>
    /// Static extension methods only; nothing is cached or shared, so calls can come in any order.
    /// </summary>
    public static class DrawingExt
    {
        /// <summary>
        /// Returns the single RotateFlipType equal to applying baseValue first and then operand,
        /// where each value means rotate first and then flip horizontally, as Image.RotateFlip
        /// reads it. In effect the result is flipped when exactly one input is flipped. Its
        /// rotation is base plus operand rotation when base is unflipped, or base minus operand
        /// rotation when base is flipped, modulo 360. Example:
        /// RotateNoneFlipX.Plus(Rotate90FlipNone) gives 0 − 90 = 270 with the flip kept, i.e.
        /// Rotate270FlipX.
        /// </summary>
        public static RotateFlipType Plus(this RotateFlipType baseValue, RotateFlipType operand)
        {
            // The outer switch picks the row by baseValue and the inner one picks the column by
            // operand. The enum's FlipY and FlipXY names share numeric values with the eight cases
            // listed, so they land in the matching case.
            switch (baseValue)
            {
                // Identity row: every operand comes back unchanged.
                case RotateFlipType.RotateNoneFlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate270FlipX;
                        // Reached only by a number outside the eight distinct enum values, such as
                        // an out-of-range integer cast.
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Unflipped base: rotations add and an operand flip passes through, so 90 plus
                // Rotate270FlipNone wraps to RotateNoneFlipNone and 90 plus Rotate270FlipX wraps
                // to RotateNoneFlipX.
                case RotateFlipType.Rotate90FlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Adding 180 maps each rotation to its opposite; 180 + 270 = 450, which wraps to
                // Rotate90.
                case RotateFlipType.Rotate180FlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate90FlipX;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Adding 270 is the same as stepping one quarter back from the operand's rotation:
                // column RotateNone gives Rotate270, and column Rotate90 gives RotateNone.
                case RotateFlipType.Rotate270FlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate180FlipX;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Flipped base: the operand's rotation is subtracted instead of added, because a
                // rotation applied after a horizontal flip turns the other way. 0 − 90 gives
                // Rotate270FlipX. A flipped operand cancels the flip, so RotateNoneFlipX plus
                // RotateNoneFlipX is the identity.
                case RotateFlipType.RotateNoneFlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // 90 minus the operand's rotation: Rotate180FlipNone gives 90 − 180 = −90, i.e.
                // Rotate270FlipX, and Rotate90FlipX cancels completely to RotateNoneFlipNone.
                case RotateFlipType.Rotate90FlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // 180 minus the operand's rotation: the Rotate90 and Rotate270 columns keep their
                // own rotation (180 − 90 = 90, 180 − 270 = −90 = 270) while the flip follows the
                // one-flipped rule.
                case RotateFlipType.Rotate180FlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // 270 minus the operand's rotation: column Rotate90FlipNone gives Rotate180FlipX,
                // and column Rotate270FlipX gives the identity.
                case RotateFlipType.Rotate270FlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // The base is checked before the operand, so when both are invalid the exception
                // names baseValue.
                default:
                    throw new ArgumentOutOfRangeException(nameof(baseValue), baseValue, null);
            }
        }

        /// <summary>
        /// Returns the transform x that, applied after operand, gives baseValue, that is
        /// operand.Plus(x) == baseValue for each pair in the table. Plus is not commutative once a
        /// flip is involved, so x.Plus(operand) can differ. Rotate90FlipNone.Minus(RotateNoneFlipX)
        /// is Rotate270FlipX, and FlipX followed by Rotate270FlipX is 0 − 270 = 90, back to
        /// Rotate90FlipNone. By contrast, Rotate270FlipX.Plus(RotateNoneFlipX) is
        /// Rotate270FlipNone.
        /// </summary>
        public static RotateFlipType Minus(this RotateFlipType baseValue, RotateFlipType operand)
        {
            // For each pair the result is flipped when exactly one input is flipped. Its rotation
            // is base minus operand rotation when operand is unflipped, and operand minus base
            // rotation when operand is flipped, modulo 360.
            switch (baseValue)
            {
                // Identity base: unflipped operands yield their inverse rotation (Rotate90 and
                // Rotate270 swap), while flipped operands come back unchanged because each flipped
                // value undoes itself.
                case RotateFlipType.RotateNoneFlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate270FlipX;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Unflipped operand: 90 − 270 = −180, so Rotate270FlipNone gives
                // Rotate180FlipNone. Flipped operand: its rotation minus 90, so RotateNoneFlipX
                // gives Rotate270FlipX.
                case RotateFlipType.Rotate90FlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate180FlipX;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // 180 − 90 leaves Rotate90, and a flipped operand gives its rotation minus 180, so
                // Rotate90FlipX yields Rotate270FlipX.
                case RotateFlipType.Rotate180FlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate90FlipX;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Unflipped operand: 270 − 90 = 180. Flipped operand: Rotate270FlipX gives 270 −
                // 270 = 0 with the flip kept, i.e. RotateNoneFlipX.
                case RotateFlipType.Rotate270FlipNone:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.RotateNoneFlipX;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Base rotation is 0, so an unflipped Rotate90 operand gives −90 with the flip
                // kept (Rotate270FlipX), and a flipped operand gives back its own rotation
                // unflipped.
                case RotateFlipType.RotateNoneFlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // Rotate90FlipNone gives 90 − 90 = 0 with the flip kept. RotateNoneFlipX gives 0 −
                // 90 = 270 with no flip.
                case RotateFlipType.Rotate90FlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // With a 180 base both subtraction orders agree, so each column's rotation is its
                // own rotation plus 180, and the flip follows the one-flipped rule.
                case RotateFlipType.Rotate180FlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // A flipped operand gives its rotation minus 270: RotateNoneFlipX yields
                // Rotate90FlipNone, and Rotate270FlipX yields the identity.
                case RotateFlipType.Rotate270FlipX:
                    switch (operand)
                    {
                        case RotateFlipType.RotateNoneFlipNone:
                            return RotateFlipType.Rotate270FlipX;
                        case RotateFlipType.Rotate90FlipNone:
                            return RotateFlipType.Rotate180FlipX;
                        case RotateFlipType.Rotate180FlipNone:
                            return RotateFlipType.Rotate90FlipX;
                        case RotateFlipType.Rotate270FlipNone:
                            return RotateFlipType.RotateNoneFlipX;
                        case RotateFlipType.RotateNoneFlipX:
                            return RotateFlipType.Rotate90FlipNone;
                        case RotateFlipType.Rotate90FlipX:
                            return RotateFlipType.Rotate180FlipNone;
                        case RotateFlipType.Rotate180FlipX:
                            return RotateFlipType.Rotate270FlipNone;
                        case RotateFlipType.Rotate270FlipX:
                            return RotateFlipType.RotateNoneFlipNone;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(operand), operand, null);
                    }

                // As in Plus, the base is validated before the operand.
                default:
                    throw new ArgumentOutOfRangeException(nameof(baseValue), baseValue, null);
            }
        }

        /// <summary>
        /// Multiplies each coordinate by the matching factor. Here scale serves only as a pair of X
        /// and Y factors, not as a position: (10, 4) by (2, 0.5) gives (20, 2).
        /// </summary>
        public static PointF ScaleBy(this PointF point, PointF scale)
        {
            return new PointF(point.X * scale.X, point.Y * scale.Y);
        }

        /// <summary>
        /// Width uses scale.X and Height uses scale.Y. There is no clamping, so a negative factor
        /// gives a negative size.
        /// </summary>
        public static SizeF ScaleBy(this SizeF size, PointF scale)
        {
            return new SizeF(size.Width * scale.X, size.Height * scale.Y);
        }

        /// <summary>
        /// Scales the location as well as the size, so the rectangle moves relative to the origin:
        /// (10, 10, 20, 20) by (2, 2) becomes (20, 20, 40, 40).
        /// </summary>
        public static RectangleF ScaleBy(this RectangleF rectangle, PointF scale)
        {
            return new RectangleF(ScaleBy(rectangle.Location, scale), ScaleBy(rectangle.Size, scale));
        }

        /// <summary>
        /// Keeps Location and scales only Size, so the top-left corner stays put: (10, 10, 20, 20)
        /// by (2, 2) becomes (10, 10, 40, 40).
        /// </summary>
        public static RectangleF ScaleByNoMove(this RectangleF rectangle, PointF scale)
        {
            return new RectangleF(rectangle.Location, ScaleBy(rectangle.Size, scale));
        }

        /// <summary>
        /// Left and Right use the X factor, and Top and Bottom use the Y factor. Each product is
        /// rounded up to a whole pixel, so a fractional result is never cut down: Left 3 at X 1.5
        /// gives 4.5, stored as 5. Convert.ToInt32 throws OverflowException if a product exceeds
        /// the int range.
        /// </summary>
        public static Padding ScaleBy(this Padding padding, PointF scale)
        {
            return new Padding(
                Convert.ToInt32(Math.Ceiling(padding.Left * scale.X)),
                Convert.ToInt32(Math.Ceiling(padding.Top * scale.Y)),
                Convert.ToInt32(Math.Ceiling(padding.Right * scale.X)),
                Convert.ToInt32(Math.Ceiling(padding.Bottom * scale.Y))
            );
        }

        /// <summary>
        /// The Rectangle overloads only convert the rectangle to RectangleF and defer to the
        /// RectangleF overload with the same size types. Those overloads in turn convert Size
        /// arguments to SizeF.
        /// </summary>
        public static RectangleF Scale(this Rectangle rectangle, Size oldContainerSize, Size newContainerSize)
        {
            return Scale((RectangleF)rectangle, oldContainerSize, newContainerSize);
        }

        /// <summary>
        /// Same forwarding, for a fractional old container size.
        /// </summary>
        public static RectangleF Scale(this Rectangle rectangle, SizeF oldContainerSize, Size newContainerSize)
        {
            return Scale((RectangleF)rectangle, oldContainerSize, newContainerSize);
        }

        /// <summary>
        /// Same forwarding, for a fractional new container size.
        /// </summary>
        public static RectangleF Scale(this Rectangle rectangle, Size oldContainerSize, SizeF newContainerSize)
        {
            return Scale((RectangleF)rectangle, oldContainerSize, newContainerSize);
        }

        /// <summary>
        /// Same forwarding, with both container sizes already fractional.
        /// </summary>
        public static RectangleF Scale(this Rectangle rectangle, SizeF oldContainerSize, SizeF newContainerSize)
        {
            return Scale((RectangleF)rectangle, oldContainerSize, newContainerSize);
        }

        /// <summary>
        /// Converts both sizes to SizeF; every overload ends in the SizeF/SizeF version below, so a
        /// change to the scaling rule belongs only there.
        /// </summary>
        public static RectangleF Scale(this RectangleF rectangle, Size oldContainerSize, Size newContainerSize)
        {
            return Scale(rectangle, (SizeF)oldContainerSize, (SizeF)newContainerSize);
        }

        public static RectangleF Scale(this RectangleF rectangle, SizeF oldContainerSize, Size newContainerSize)
        {
            return Scale(rectangle, oldContainerSize, (SizeF)newContainerSize);
        }

        public static RectangleF Scale(this RectangleF rectangle, Size oldContainerSize, SizeF newContainerSize)
        {
            return Scale(rectangle, (SizeF)oldContainerSize, newContainerSize);
        }

        /// <summary>
        /// Maps a rectangle laid out in a container of oldContainerSize to the same relative place
        /// in a container of newContainerSize. X and Width are scaled by the width ratio, and Y and
        /// Height by the height ratio.
        /// </summary>
        public static RectangleF Scale(this RectangleF rectangle, SizeF oldContainerSize, SizeF newContainerSize)
        {
            // If any of the six dimensions is zero, the product is zero and the rectangle is
            // returned unchanged. This keeps the divisions below from dividing by a zero old size
            // and skips empty rectangles or containers. Whether a tiny non-zero product also
            // counts depends on MathExt.ApproxEquals.
            if (
                MathExt.ApproxEquals(rectangle.Width * rectangle.Height *
                                   oldContainerSize.Width * oldContainerSize.Height *
                                   newContainerSize.Width * newContainerSize.Height, 0f))
            {
                return rectangle;
            }

            // Example: rectangle (10, 20, 30, 40) with old size 100×200 and new size 50×100 gives
            // scale 0.5 on both axes and the result (5, 10, 15, 20).
            var scaleX = newContainerSize.Width / oldContainerSize.Width;
            var scaleY = newContainerSize.Height / oldContainerSize.Height;

            return new RectangleF
            {
                X = rectangle.X * scaleX,
                Y = rectangle.Y * scaleY,
                Width = rectangle.Width * scaleX,
                Height = rectangle.Height * scaleY
            };
        }

        /// <summary>
        /// Computes the largest centred region of old_size that has the given width/height ratio,
        /// with even sizes where rounding applies, and writes it into rect. Returns -1 on bad input
        /// and 0 otherwise.
        /// </summary>
        public static int Crop(ref this Rectangle rect, Size old_size, double aspect_ratio)
        {

            // A zero dimension or a non-positive ratio logs through Log.E and returns -1 before
            // rect is touched, so the caller's rectangle keeps its old value. aspect_ratio is read
            // as width divided by height.
            if (old_size.Width == 0 || old_size.Height == 0 || aspect_ratio <= 0)
            {
                Log.E($"Crop param error:Width={old_size.Width} Height={old_size.Height} aspect_ratio={aspect_ratio}");
                return -1;
            }

            // First tries the full height and derives the width from the ratio. & -2 clears the
            // lowest bit, so an odd rounded width drops to the even number below it. Example:
            // 1920×1080 at 4/3 gives width 1440, which fits, so the height stays 1080 and is not
            // forced even.
            int new_height = old_size.Height;
            int new_width = MathExt.Rint(new_height * aspect_ratio) & -2;

            // If the full-height width does not fit, the full width is used instead and an even
            // height is derived. Example: 1000×1000 at 16/9 would need a width of about 1778, so
            // the width becomes 1000. The height 562.5 rounds to 562 or 563, and & -2 makes it 562
            // either way.
            if (new_width > old_size.Width)
            {
                new_width = old_size.Width;
                new_height = MathExt.Rint(new_width / aspect_ratio) & -2;
            }

            // Integer division centres the crop and puts an odd leftover pixel on the right or
            // bottom. For the 1000×1000 case, y = (1000 − 562) / 2 = 219. For 1920×1080 at 4/3, x
            // = 240 and y = 0.
            var x = (old_size.Width - new_width) / 2;
            var y = (old_size.Height - new_height) / 2;

            // The fields are written through the ref receiver, so the caller's Rectangle variable
            // changes in place and its previous X, Y, Width and Height are discarded.
            rect.X = x;
            rect.Y = y;
            // An extreme ratio can round one side down to 0; for example, a width of 1 becomes 0
            // after & -2. Math.Max raises it to 1 pixel, but x and y were already computed from
            // the 0 value.
            rect.Width = Math.Max(new_width, 1);
            rect.Height = Math.Max(new_height, 1);

            // 0 signals success; callers can tell the two outcomes apart only by this return
            // value.
            return 0;
        }
    }
}
