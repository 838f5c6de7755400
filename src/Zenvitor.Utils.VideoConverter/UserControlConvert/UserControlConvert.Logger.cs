/*
 * Supplies one log4net logger, keyed to the declaring type, to this partial user control.
 */
using System.Reflection;
using System.Windows.Forms;
using log4net;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        private static readonly ILog AnotarLogger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    }
}
