/*
 * Dialog view model that adds nothing to DialogViewModel and uses its behavior unchanged.
 */
namespace Zenvitor.LightEditorPro.ViewModels
{
    internal class CloseDialogViewModel : DialogViewModel
    {
        public CloseDialogViewModel(): base()
        {

        }
    }
}
