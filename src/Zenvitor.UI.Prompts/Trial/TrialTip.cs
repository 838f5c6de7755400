namespace Zenvitor.UI.Prompts.Trial
{
    /// <summary>
    /// 试用提醒中的一条说明
    /// </summary>
    public class TrialTip
    {
        /// <summary>
        /// 说明文本
        /// </summary>
        public string Desc { get; set; }

        /// <summary>
        /// 该权限是否有效；无效的显示为灰色
        /// </summary>
        public bool Valid { get; set; } = true;

        /// <summary>
        /// 插入位置；超出范围时按有效性排列
        /// </summary>
        public int Index { get; set; } = -1;
    }

    /// <summary>
    /// 试用提醒的三列：非会员、自由版、VIP
    /// </summary>
    public enum TrialTipType
    {
        None, Free, VIP
    }
}
