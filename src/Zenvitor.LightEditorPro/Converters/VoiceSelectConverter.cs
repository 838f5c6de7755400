/*
 * Finds, in a bound collection of voice items, the first whose voice equals a bound name, and
 * returns that item, its icon as an image, or a property chosen by the converter parameter. When
 * nothing matches it returns Binding.DoNothing, so the target keeps its current value.
 */
using RecCloud.WebServer.Model.AITextToVoice;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace Zenvitor.LightEditorPro.Converters
{
    /// <summary>
    /// 根据音色名字选择一个音色返回
    /// </summary>
    public class VoiceSelectConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Before the name or the voice collection is set, the values are null or unset, and
            // no item matches.
            string voiceName = values[0]?.ToString();
            ObservableCollection<VoicesItem> vis = values[1] as ObservableCollection<VoicesItem>;
            // The match uses string Equals, so case matters; a missing collection leaves vi null.
            var vi = vis?.FirstOrDefault(v => v.voice.Equals(voiceName));
            var p = parameter?.ToString();
            if (vi == null)
                return Binding.DoNothing;
            if (string.IsNullOrEmpty(p))
                return vi;
            if (p.Equals("icon"))
            {
                // The UriSource assignment sits between BeginInit and EndInit, and vi.icon may be
                // a relative or an absolute URI.
                BitmapImage image = new BitmapImage();
                image.BeginInit();
                image.UriSource = new Uri(vi.icon,UriKind.RelativeOrAbsolute);
                image.EndInit();
                return image;
            }
            // Any other parameter is read by reflection as the name of a public property on the
            // item and must match it exactly.
            return vi.GetType().GetProperty(parameter.ToString()).GetValue(vi);
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            // Returns a one-element array holding DoNothing, so the first source is left unchanged
            // on reverse updates.
            return new object[] { Binding.DoNothing };
        }
    }
}
