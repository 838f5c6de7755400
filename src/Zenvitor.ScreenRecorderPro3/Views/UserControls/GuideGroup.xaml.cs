/*
 * Draws guide highlights over three named elements of the main window. Once MainWindow has
 * rendered, FindControl walks its whole visual tree to find each element. GetRect then measures
 * the element in this control's coordinates, padded by 10 pixels on every side. Each result is
 * placed into guide1Rect/rectangle1, guide2Rect/rectangle2 or guide3Rect/rectangle3.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Views.UserControls
{
    /// <summary>
    /// GuideGroup.xaml 的交互逻辑
    /// </summary>
    public partial class GuideGroup : UserControl
    {
        public GuideGroup()
        {
            InitializeComponent();
            // ContentRendered is hooked only when AppSettings.RecGuide is set. Waiting for it
            // matters because RenderSize and layout positions are not final before the first
            // render.
            if (AppSettings.RecGuide)
            {
                MainWindow.Instance.ContentRendered += Instance_ContentRendered;
            }
        }

        void Instance_ContentRendered(object sender, EventArgs e)
        {
            var toolBar = FindControl<Grid>("Guide1Grid", MainWindow.Instance);            
            guide1Rect.Rect = GetRect(toolBar);
            rectangle1.Margin = new Thickness(guide1Rect.Rect.Left, guide1Rect.Rect.Top, 0, 0);
            var fullScreenGrid = FindControl<StackPanel>("Guide2Grid", MainWindow.Instance);
            guide2Rect.Rect = GetRect(fullScreenGrid);
            rectangle2.Margin = new Thickness(guide2Rect.Rect.Left, guide2Rect.Rect.Top, 0, 0);
            //录制按钮入口指引
            var recordBtnGrid = FindControl<Grid>("gridRec", MainWindow.Instance);
            guide3Rect.Rect = GetRect(recordBtnGrid);
            rectangle3.Margin = new Thickness(guide3Rect.Rect.Left, guide3Rect.Rect.Top, 0, 0);
        }

        private Rect GetRect(FrameworkElement frameworkElement)
        {
            // The box starts at (-10,-10) in the element's own space and each size grows by 20, so
            // it is 10 larger on every side. For example, an element at (100,50) sized 80x30 gives
            // a Rect at (90,40) sized 100x50.
            Point point = frameworkElement.TranslatePoint(new Point(-10, -10), this);
            Size size = frameworkElement.RenderSize;
            size.Width += 20;
            size.Height += 20;           
            return new Rect(point, size);
        }

        public static T FindControl<T>(string controlName, FrameworkElement root, bool isLast = false)
            where T : FrameworkElement
        {
            List<T> lstselected = new List<T>();

            // Collects every element of type T under root, then picks one by Name. The result is
            // null when no element of type T exists or, without isLast, when none has that name.
            FindVisualChild<T>(root, ref lstselected);
            if (lstselected.Count > 0)
            {
                var ctrl = lstselected.FirstOrDefault(_ctrl=> _ctrl.Name == controlName);
                if (isLast)
                    ctrl = lstselected.Last(_ctrl => _ctrl.Name == controlName);
                return ctrl;
            }
            return null;
        }

        private static void FindVisualChild<T>(DependencyObject parent, ref List<T> lstT) where T : DependencyObject
        {
            if (parent != null)
            {
                int childrens = VisualTreeHelper.GetChildrenCount(parent);
                for (int i = 0; i < childrens; i++)
                {
                    Visual vChild = (Visual) VisualTreeHelper.GetChild(parent, i);
                    if (vChild is T)
                    {
                        lstT.Add(vChild as T);
                    }
                    // Each child is tested before it is recursed into, so the list is in
                    // depth-first pre-order and an ancestor comes before its descendants.
                    FindVisualChild(vChild, ref lstT);
                }
            }
        }
    }
}
