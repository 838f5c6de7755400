/*
 * Keeps a canvas's edit elements in list order and forwards drawing, mouse events, deselection and
 * hit testing to each non-null entry. Handlers called from these loops must not add or remove
 * entries, since List enumeration throws once the list changes.
 */
using System.Collections.Generic;
using System.Drawing;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class ElementsList : List<EditElement>
    {
        /// <summary>
        /// 绘制所有元素
        /// </summary>
        public void Draw(Graphics graphics)
        {
            // Elements paint in list order, so later entries cover earlier ones.
            foreach (var element in this)
            {
                if (element != null)
                {
                    element.Draw(graphics);
                }
            }
        }

        /// <summary>
        /// 当鼠标左键按下时，遍历处理父鼠标按下事件
        /// </summary>
        public void OnMouseLeftDown(int x, int y)
        {
            // Every element hears the event, not only the one under the point; each element
            // decides for itself whether it applies.
            foreach (var element in this)
            {
                if (element != null)
                {
                    element.OnParentMouseLeftDown(x, y);
                }
            }
        }

        /// <summary>
        /// 当鼠标移动时，遍历处理父鼠标移动事件
        /// </summary>
        public void OnMouseMove(int x, int y)
        {
            foreach (var element in this)
            {
                if (element != null)
                {
                    element.OnParentMouseMove(x, y);
                }
            }
        }

        /// <summary>
        /// 当鼠标按键放下时，遍历处理父鼠标放下事件
        /// </summary>
        public void OnMouseLeftUp(int x, int y)
        {
            foreach (var element in this)
            {
                if (element != null)
                {
                    element.OnParentMouseLeftUp(x, y);
                }
            }
        }

        /// <summary>
        /// 依次设置所有的元素为非选中状态
        /// </summary>
        public void DeSelect()
        {
            foreach (var element in this)
            {
                if (element != null)
                {
                    element.Selected = false;
                }
            }
        }

        /// <summary>
        /// 返回在指定点上的元素
        /// </summary>
        public EditElement ClickableElementAt(int x, int y)
        {
            // The first match in list order wins, which is the lowest painted element where shapes
            // overlap; null when nothing is hit.
            foreach (var element in this)
            {
                if (element != null && element.ClickableAt(x, y))
                {
                    return element;
                }
            }
            return null;
        }
    }
}
