/*
 * Tells whether a key event is Alt with Up or Down, read from SystemKey because Alt makes them
 * system keys, or F4.
 */
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Controls
{
    internal class KeyboardUtilities
    {
        internal static bool IsKeyModifyingPopupState(KeyEventArgs e)
        {
            return ((Keyboard.Modifiers & ModifierKeys.Alt) == ModifierKeys.Alt 
                    && (e.SystemKey == Key.Down || e.SystemKey == Key.Up))
                   || e.Key == Key.F4;
        }
    }
}
