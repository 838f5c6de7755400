/*
 * ClipRange models a span between two long positions, Left and Right, and raises change
 * notifications as they move. Setting Left or Right also notifies Size and raises ValueChanged,
 * Location shifts the whole span while keeping its size, and setting Size moves only Right.
 * Equality, hashing and ordering use only the two positions and ignore the limit, selection and
 * rectangle properties.
 */
using System;
using System.Drawing;
using System.Linq.Expressions;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Model
{
    public class ClipRange : BindableBase, IEquatable<ClipRange>, IComparable<ClipRange>
    {
        private long _left;

        private long _right;

        public long Left
        {
            get
            {
                return _left;
            }

            set
            {
                if (Left == value)
                {
                    return;
                }
                _left = value;
                OnPropertyChanged(() => Left);
                OnPropertyChanged(() => Size);
                // ValueChanged is raised by the Left and Right setters only; the Location and Size
                // setters notify properties but do not raise it.
                OnValueChanged();
            }
        }

        public long Right
        {
            get
            {
                return _right;
            }

            set
            {
                if (Right == value)
                {
                    return;
                }
                _right = value;
                OnPropertyChanged(() => Right);
                OnPropertyChanged(() => Size);
                OnValueChanged();
            }
        }

        public long Location
        {
            get
            {
                return Left;
            }

            set
            {
                if (Location == value)
                {
                    return;
                }
                // The size must be read before _left changes, because Size is computed from Left
                // and Right. Example: Left 10, Right 30, set Location to 50, so size is 20 and
                // Right becomes 70.
                var size = Size;
                _left = value;
                // checked makes a sum past long.MaxValue throw OverflowException instead of
                // wrapping.
                checked
                {
                    _right = Left + size;
                }

                OnPropertyChanged(() => Location);
                OnPropertyChanged(() => Left);
                OnPropertyChanged(() => Right);
            }
        }

        public long Size
        {
            get
            {
                // A reversed span reads as empty: Left 50 and Right 40 give Size 0.
                if (Right >= Left)
                {
                    return checked(Right - Left);
                }
                return 0L;
            }

            set
            {
                // The comparison uses the clamped Size, so on a reversed span setting Size to 0
                // returns here and changes nothing.
                if (Size == value)
                {
                    return;
                }
                checked
                {
                    // Right is rebuilt from Left: Left 10 with Size set to 5 gives Right 15. A
                    // negative value puts Right below Left, and Size then reads 0.
                    _right = Left + value;
                }

                OnPropertyChanged(() => Size);
                OnPropertyChanged(() => Right);
            }
        }

        /// <summary>
        /// The Min and Max limits are plain stored values that none of the setters here check.
        /// </summary>
        public long MinLeft
        {
            get; set;
        }

        public long MaxLeft
        {
            get; set;
        }

        public long MinRight
        {
            get; set;
        }

        public long MaxRight
        {
            get; set;
        }

        public bool Selected
        {
            get; set;
        }

        public RectangleF SelectorLeft
        {
            get; set;
        }

        public RectangleF SelectorRight
        {
            get; set;
        }

        public RectangleF RangeBody
        {
            get; set;
        }

        public event EventHandler ValueChanged;

        public virtual void OnValueChanged()
        {
            EventExt.Raise(ValueChanged, this, EventArgs.Empty);
        }

        /// <summary>
        /// other must not be null, because its fields are read directly.
        /// </summary>
        public int CompareTo(ClipRange other)
        {
            // Orders by Left, then by Right. The positions are compared directly, so any
            // difference within the long range orders correctly.
            return (_left != other._left) ? _left.CompareTo(other._left) : _right.CompareTo(other._right);
        }

        public bool Equals(ClipRange other)
        {
            if (ReferenceEquals(other, null))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            return _left == other._left && _right == other._right;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // The exact type check means a subclass instance never equals a base instance through
            // this override, even with the same positions.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((ClipRange)obj);
        }

        public override int GetHashCode()
        {
            // Multiplying Left by 397 before the XOR keeps swapped spans, such as 1 to 2 and 2 to
            // 1, from always sharing a hash.
            return (_left.GetHashCode()*397)^_right.GetHashCode();
        }

        public static bool operator ==(ClipRange left, ClipRange right)
        {
            // The static object.Equals returns true for two nulls and false for one, and otherwise
            // calls the Equals override.
            return Equals(left, right);
        }

        public static bool operator !=(ClipRange left, ClipRange right)
        {
            return !Equals(left, right);
        }
    }
}
