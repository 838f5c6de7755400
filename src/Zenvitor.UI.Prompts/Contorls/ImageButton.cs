using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.UI.Prompts.Contorls
{
    /// <summary>
    /// A button that shows only an image.
    /// </summary>
    public class ImageButton : Button
    {
        public static readonly DependencyProperty SourceProperty = DependencyProperty.Register(
            nameof(Source), typeof(ImageSource), typeof(ImageButton),
            new PropertyMetadata(null, (d, e) => ((ImageButton)d).image.Source = (ImageSource)e.NewValue));

        private readonly Image image = new Image { Stretch = Stretch.None };

        public ImageSource Source
        {
            get => (ImageSource)GetValue(SourceProperty);
            set => SetValue(SourceProperty, value);
        }

        public ImageButton()
        {
            Content = image;
            Cursor = Cursors.Hand;
            Background = Brushes.Transparent;
            BorderThickness = new Thickness(0);
        }
    }
}
