/*
 * Holds two integer values, a remaining time and a progress, without logic.
 */
namespace Zenvitor.Media.Editing
{
    public struct ProgressInfo
    {
        public int RemainingTime
        {
            get; set;
        }
        public int Progress
        {
            get; set;
        }
    }
}
