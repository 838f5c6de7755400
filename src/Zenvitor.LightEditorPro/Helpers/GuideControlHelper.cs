/*
 * Searches the WPF visual tree. FindControl collects every descendant of a type under a root,
 * depth-first through the recursive FindVisualChild, and picks one by Name. FindSimpleVisualChild
 * follows first children downward, and GetParentObject walks up through ancestors for a type and
 * an optional name.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Markup;
using System.Windows.Threading;
using Screen = System.Windows.Forms.Screen;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class GuideControlHelper
    {
        /// <summary>
        /// 在可视元素中查找指定名称的控件
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="controlName"></param>
        /// <param name="root"></param>
        /// <param name="isLast"></param>
        /// <returns></returns>
        public static T FindControl<T>(string controlName, FrameworkElement root, bool isLast = false) where T : FrameworkElement
        {
            // 存储所有指定类型的控件列表
            var ctrlList = new List<T>();
            // The list is filled in depth-first pre-order and holds only the root's descendants,
            // never the root itself.
            FindVisualChild<T>(root, ref ctrlList);
            if (ctrlList.Count > 0)
            {
                T ctrl = ctrlList.FirstOrDefault(item => item.Name == controlName);
                //end search the last of ctrl ,by designer.
                if (isLast)
                {
                    // isLast switches to the last match in that order, for when several controls
                    // share the name; no match in either case yields null.
                    ctrl = ctrlList.LastOrDefault(item => item.Name == controlName);
                }
                return ctrl;
            }
            return null;
        }

        /// <summary>
        /// 查找指定条件的控件，只适应于只有一个子元素的可视元素
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="element"></param>
        /// <returns></returns>
        public static T FindSimpleVisualChild<T>(DependencyObject element) where T : class
        {
            while (element != null)
            {
                if (element is T) return element as T;
                // Follows only child index 0, so each element along the way must have at least one
                // child until a T is found; an element that is already a T is returned at once.
                element = System.Windows.Media.VisualTreeHelper.GetChild(element, 0);
            }
            return null;
        }

        /// <summary>
        /// 递归查找可视元素中所有指定类型的元素
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="parent"></param>
        /// <param name="lstT"></param>
        private static void FindVisualChild<T>(DependencyObject parent, ref List<T> lstT) where T : DependencyObject
        {
            if (parent != null)
            {
                T typedChild = null;
                int count = System.Windows.Media.VisualTreeHelper.GetChildrenCount(parent);
                for (int i = 0; i < count; i++)
                {
                    // A child that is not a Visual becomes null, and the recursive call on it does
                    // nothing.
                    System.Windows.Media.Visual child = System.Windows.Media.VisualTreeHelper.GetChild(parent, i) as System.Windows.Media.Visual;
                    typedChild = child as T;
                    if (typedChild != null)
                    {
                        lstT.Add(typedChild);
                    }
                    FindVisualChild<T>(child, ref lstT);
                }
            }
        }

        /// <summary>
        /// 查找父对象的指定类型
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="obj"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        public static T GetParentObject<T>(DependencyObject obj, string name) where T : FrameworkElement
        {
            DependencyObject parent = System.Windows.Media.VisualTreeHelper.GetParent(obj);

            while (parent != null)
            {
                // The search starts at obj's parent, never obj itself; a null or empty name
                // accepts the first ancestor of type T.
                if (parent is T && (((T)parent).Name == name | string.IsNullOrEmpty(name)))
                {
                    return (T)parent;
                }

                parent = System.Windows.Media.VisualTreeHelper.GetParent(parent);
            }

            return null;
        }
    }
}
