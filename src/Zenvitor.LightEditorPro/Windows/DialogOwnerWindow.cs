using System.Windows;

namespace Zenvitor.LightEditorPro.Windows
{
    /// <summary>A window or view model that can be dimmed while it owns an open dialog.</summary>
    public interface IDialogOwner
    {
        bool Masked { get; set; }
    }

    /// <summary>
    /// A window that owns dialogs: while Masked is set its content is dimmed (see
    /// DialogOwnerMaskedOpacityConverter). Base of the editor's and the recorder's windows.
    /// </summary>
    public class DialogOwnerWindow : Window, IDialogOwner
    {
        public static readonly DependencyProperty MaskedProperty =
            DependencyProperty.Register("Masked", typeof(bool), typeof(DialogOwnerWindow), new PropertyMetadata(false, OnMaskedChanged));

        private static readonly DialogOwnerMaskedOpacityConverter opacityConverter = new DialogOwnerMaskedOpacityConverter();

        public bool Masked
        {
            get { return (bool)GetValue(MaskedProperty); }
            set { SetValue(MaskedProperty, value); }
        }

        protected override void OnContentChanged(object oldContent, object newContent)
        {
            base.OnContentChanged(oldContent, newContent);
            ApplyMask();
        }

        private static void OnMaskedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((DialogOwnerWindow)d).ApplyMask();
        }

        private void ApplyMask()
        {
            if (Content is UIElement content)
                content.Opacity = (double)opacityConverter.Convert(Masked, typeof(double), null, null);
        }
    }
}
