/*
 * Extends ComboBox with three dependency properties (a vertical offset, a background corner radius
 * and a light-background flag) whose values a style or template can bind to. The static
 * constructor redirects the default style lookup to this type. Each property's metadata marks
 * changes as affecting rendering and the parent's measure pass, so setting one re-renders the
 * control and re-measures its container. Defaults are 0, a zero CornerRadius and false.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// 对ComboBox重写样式，增加属性
    /// </summary>
    public class ComboBoxEx : ComboBox
    {
        /// <summary>
        /// VerticalOffset DependencyProperty
        /// </summary>
        public static readonly DependencyProperty VerticalOffsetProperty = DependencyProperty.Register("VerticalOffset",
                                                                                                            typeof(double),
                                                                                                            typeof(ComboBoxEx),
                                                                                                            new FrameworkPropertyMetadata((double)0,
                                                                                                              FrameworkPropertyMetadataOptions.AffectsRender |
                                                                                                              FrameworkPropertyMetadataOptions.AffectsParentMeasure));

        /// <summary>
        /// BackgroundCornerRadius DependencyProperty
        /// </summary>
        public static readonly DependencyProperty BackgroundCornerRadiusProperty = DependencyProperty.Register("BackgroundCornerRadius",
                    typeof(CornerRadius),
                    typeof(ComboBoxEx),
                    new FrameworkPropertyMetadata(new CornerRadius(0, 0, 0, 0),
                                                  FrameworkPropertyMetadataOptions.AffectsParentMeasure |
                                                  FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// IsLight DependencyProperty
        /// </summary>
        public static readonly DependencyProperty IsLightProperty = DependencyProperty.Register("IsLight",
                    typeof(bool),
                    typeof(ComboBoxEx),
                    new FrameworkPropertyMetadata(false,
                                                  FrameworkPropertyMetadataOptions.AffectsParentMeasure |
                                                  FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// 构造函数
        /// </summary>
        static ComboBoxEx()
        {
            // Overriding the default style key makes WPF look up a theme style keyed to ComboBoxEx
            // instead of reusing ComboBox's, so that style is where this control's template comes
            // from.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ComboBoxEx),
                                                       new FrameworkPropertyMetadata(typeof(ComboBoxEx)));
        }

        /// <summary>
        /// 控件垂直偏移量
        /// </summary>
        public double VerticalOffset
        {
            // These wrappers only forward to GetValue and SetValue; XAML and bindings set the
            // dependency property directly without calling them, so any logic added here would be
            // skipped.
            get { return (double)GetValue(VerticalOffsetProperty); }
            set { SetValue(VerticalOffsetProperty, value); }
        }

        /// <summary>
        /// 控件边角圆角程度
        /// </summary>
        public CornerRadius BackgroundCornerRadius
        {
            // Defaults to a radius of 0 on all four corners, giving square corners until a style
            // or caller sets it.
            get { return (CornerRadius)GetValue(BackgroundCornerRadiusProperty); }
            set { SetValue(BackgroundCornerRadiusProperty, value); }
        }

        /// <summary>
        /// 当前背景是否设置为亮色
        /// </summary>
        public bool IsLight
        {
            // Defaults to false; like the other two properties, changing it triggers a render and
            // a measure of the parent.
            get { return (bool)GetValue(IsLightProperty); }
            set { SetValue(IsLightProperty, value); }
        }
    }
}
