/*
 * Loads six SVG icons once, in the static constructor, from the icon folder that WpsModel exposes,
 * and keeps them in shared ImageSource properties. Reading WpsConfigIconPath runs WpsModel's
 * static initialization first, so that folder is set before the paths are built.
 */
using Zenvitor.LightEditorPro.Helpers;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Models
{
    public class WpsIcon
    {
        public static ImageSource CenterIcon { get; set; }

        public static ImageSource ExitIcon { get; set; }

        public static ImageSource PrivilegeIcon { get; set; }

        public static ImageSource ContactIcon { get; set; }

        public static ImageSource SignWhiteIcon { get; set; }

        public static ImageSource SignIcon { get; set; }

        static WpsIcon()
        {
            // Each path joins the shared icon folder with a fixed file name. The public setters
            // let other code replace any icon after this first load.
            CenterIcon = ImageResFileHelper.GetSvgImage(System.IO.Path.Combine(WpsModel.WpsConfigIconPath, "center_icon.svg"));
            PrivilegeIcon = ImageResFileHelper.GetSvgImage(System.IO.Path.Combine(WpsModel.WpsConfigIconPath, "privilege_icon.svg"));
            ExitIcon = ImageResFileHelper.GetSvgImage(System.IO.Path.Combine(WpsModel.WpsConfigIconPath, "exit_icon.svg"));
            SignWhiteIcon = ImageResFileHelper.GetSvgImage(System.IO.Path.Combine(WpsModel.WpsConfigIconPath, "button_sign_white.svg"));
            ContactIcon = ImageResFileHelper.GetSvgImage(System.IO.Path.Combine(WpsModel.WpsConfigIconPath, "contact_icon.svg"));
            SignIcon = ImageResFileHelper.GetSvgImage(System.IO.Path.Combine(WpsModel.WpsConfigIconPath, "sign_icon.svg"));

        }
    }
}
