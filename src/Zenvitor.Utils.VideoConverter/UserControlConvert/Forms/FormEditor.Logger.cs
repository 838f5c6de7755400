/*
 * Gives the FormEditor partial class one shared log4net logger.
 */
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using log4net;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    internal partial class FormEditor : FormBase
    {
        /// <summary>
        /// Reflection resolves DeclaringType to FormEditor, so log4net names this logger after that
        /// class.
        /// </summary>
        private static ILog AnotarLogger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
    }
}
