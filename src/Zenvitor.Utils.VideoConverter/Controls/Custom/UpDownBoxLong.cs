/*
 * Long-valued up-down box that only sets SetValueOnTextChanged, leaving formatting and parsing to
 * UpDownBox.
 */
using System;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    [CLSCompliant(false)]
    public class UpDownBoxLong : UpDownBox<Int64>
    {
        public UpDownBoxLong()
        {
            SetValueOnTextChanged = true;
        }
    }
}
