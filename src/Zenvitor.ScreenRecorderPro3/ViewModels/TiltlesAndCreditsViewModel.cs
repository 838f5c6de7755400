/*
 * Drives the dialog for editing a video's opening and closing title cards. It holds an EditInfo
 * with the title and subtitle text, lets the user pick a background image for each card with an
 * open-file dialog, and lists the installed font families. Empty texts are shown as localized
 * placeholders, and OnOK turns unchanged placeholders back into empty strings. OnOK also stores
 * the chosen backgrounds and font and deletes earlier card images. SaveImageFile renders each
 * enabled card at EditInfo.ImageSize into a temporary file, adding a corner logo when the product
 * is not registered. FontSetDic is built in each constructor and is read by the font list, by the
 * card rendering and by OnOK.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.EditImp;
using GalaSoft.MvvmLight.Command;
using log4net;
using Microsoft.Win32;
using Zenvitor.ScreenRecorderPro3.Properties;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class TiltlesAndCreditsViewModel : DialogViewModel
    {
        static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("addVideoHeadTopIcon");
        ILog log = LogManager.GetLogger(typeof(TiltlesAndCreditsViewModel));

        public Func<MemoryStream> GetHeadImageCallback;
        public Func<MemoryStream> GetTailImageCallback;

        /// <summary>
        /// Shown background for the opening card. The second constructor replaces it only when the
        /// saved background file still exists, and OnOK copies it into
        /// EditImageInfo.HeadBackImagePath even when it was never changed.
        /// </summary>
        string headImagePath = @"\Resources\Images\videoBg.png";

        public string HeadImagePath
        {
            get { return headImagePath; }
            set { Set(ref headImagePath, value); }
        }

        string tailImagePath = @"\Resources\Images\videoBg.png";

        public string TailImagePath
        {
            get { return tailImagePath; }
            set { Set(ref tailImagePath, value); }
        }

        public override ImageSource Logo
        {
            get { return logo; }
        }

        /// <summary>
        /// Maps each installed family name to its System.Drawing family. It is filled by
        /// InitFontSetCombox, and the card rendering and OnOK look up AppSettings.Font in it.
        /// </summary>
        public Dictionary<String, System.Drawing.FontFamily> FontSetDic;


        /// <summary>
        /// Localized placeholder texts. The constructors put them in place of empty titles and OnOK
        /// maps them back to "", so an empty stored title reopens showing the placeholder.
        /// </summary>
        static readonly string DefaultTitle = Localization.Localization.Get("Head");
        static readonly string DefaultSubTitle = Localization.Localization.Get("SubtitleText");

        public ICommand SelectImageFileCommand { get; private set; }

        EditInfo editImageInfo;
        public EditInfo EditImageInfo
        {
            get { return editImageInfo; }
            set { Set(ref editImageInfo, value); }
        }

        List<string> fontSetComboxIetms;
        public List<string> FontSetComboxIetms
        {
            get { return fontSetComboxIetms; }
            set { Set(ref fontSetComboxIetms, value); }
        }

        string fontSetComboxSelectValue;
        /// <summary>
        /// The setter also rebuilds FontMediaFamily, so the preview font follows each selection,
        /// even when the value is unchanged.
        /// </summary>
        public string FontSetComboxSelectValue
        {
            get { return fontSetComboxSelectValue; }
            set
            {
                Set(ref fontSetComboxSelectValue, value);
                InitFont();
            }
        }

        System.Windows.Media.FontFamily fontMediaFamily;
        public System.Windows.Media.FontFamily FontMediaFamily
        {
            get { return fontMediaFamily; }
            set { Set(ref fontMediaFamily, value); }
        }

        /// <summary>
        /// Builds the dialog for a new EditInfo with placeholder texts. InitFontSetCombox must run
        /// before InitFont because it sets the selection that InitFont reads.
        /// </summary>
        public TiltlesAndCreditsViewModel()
        {
            EditImageInfo = new EditInfo();
            EditImageInfo.HeadImageTitleStr = DefaultTitle;
            EditImageInfo.HeadImageSubTitleStr = DefaultSubTitle;

            EditImageInfo.TailImageTitleStr = DefaultTitle;
            EditImageInfo.TailImageSubTitleStr = DefaultSubTitle;

            FontSetComboxIetms = new List<string>();
            SelectImageFileCommand = new RelayCommand<string>((param) => SelectImageFileCommandImp(param));
            InitFontSetCombox();
            InitFont();
        }

        /// <summary>
        /// A non-null editInfo is used as EditImageInfo itself and only its empty texts are
        /// replaced. A null one gets a fresh EditInfo with the same defaults as the parameterless
        /// constructor.
        /// </summary>
        public TiltlesAndCreditsViewModel(EditInfo editInfo)
        {
            EditImageInfo = new EditInfo();
            if (editInfo != null)
            {
                EditImageInfo = editInfo;
                EditImageInfo.HeadImageTitleStr = string.IsNullOrEmpty(EditImageInfo.HeadImageTitleStr) ? DefaultTitle : EditImageInfo.HeadImageTitleStr;
                EditImageInfo.HeadImageSubTitleStr = string.IsNullOrEmpty(EditImageInfo.HeadImageSubTitleStr) ? DefaultSubTitle : EditImageInfo.HeadImageSubTitleStr;

                EditImageInfo.TailImageTitleStr = string.IsNullOrEmpty(EditImageInfo.TailImageTitleStr) ? DefaultTitle : EditImageInfo.TailImageTitleStr;
                EditImageInfo.TailImageSubTitleStr = string.IsNullOrEmpty(EditImageInfo.TailImageSubTitleStr) ? DefaultSubTitle : EditImageInfo.TailImageSubTitleStr;
                // A saved background path is adopted only if the file still exists; otherwise the
                // bundled default path stays shown.
                if (File.Exists(EditImageInfo.HeadBackImagePath))
                {
                    HeadImagePath = EditImageInfo.HeadBackImagePath;
                }
                if (File.Exists(EditImageInfo.TailBackImagePath))
                {
                    TailImagePath = EditImageInfo.TailBackImagePath;
                }
            }
            else
            {
                EditImageInfo.HeadImageTitleStr = DefaultTitle;
                EditImageInfo.HeadImageSubTitleStr = DefaultSubTitle;

                EditImageInfo.TailImageTitleStr = DefaultTitle;
                EditImageInfo.TailImageSubTitleStr = DefaultSubTitle;
            }


            FontSetComboxIetms = new List<string>();
            SelectImageFileCommand = new RelayCommand<string>((param) => SelectImageFileCommandImp(param));
            InitFontSetCombox();
            InitFont();
        }

        /// <summary>
        /// Enumerates the installed font families into FontSetDic and the combo box items. It then
        /// selects AppSettings.Font, or the system caption font name when that setting is empty.
        /// The selected name is not checked against the list.
        /// </summary>
        void InitFontSetCombox()
        {
            InstalledFontCollection installedfontcollection = new InstalledFontCollection();
            FontSetDic = new Dictionary<String, System.Drawing.FontFamily>();
            foreach (System.Drawing.FontFamily font in installedfontcollection.Families)
            {
                // Only the first family with a given name is kept, since Add would throw on a
                // duplicate key. Names that are blank after trimming are skipped.
                if (!FontSetDic.Keys.Contains(font.Name) && !String.IsNullOrEmpty(font.Name.Trim()))
                {
                    FontSetDic.Add(font.Name, font);
                }
            }
            FontSetComboxIetms = FontSetDic.Keys.ToList();
            FontSetComboxSelectValue = string.IsNullOrEmpty(AppSettings.Font) ? System.Drawing.SystemFonts.CaptionFont.FontFamily.Name : AppSettings.Font;
        }

        /// <summary>
        /// Converts the selected name into a WPF FontFamily for display binding. It is called from
        /// the selection setter and again at the end of each constructor.
        /// </summary>
        void InitFont()
        {
            FontMediaFamily = new System.Windows.Media.FontFamily(FontSetComboxSelectValue);
        }

        /// <summary>
        /// Renders the opening and closing cards at EditImageInfo.ImageSize truncated to ints (for
        /// example 1920x1080) and saves each one to a temporary file. The file paths are stored in
        /// HeadImagePath and TailImagePath. A disabled card gets an empty path. A card whose render
        /// returns null keeps its old path, and the method still returns true.
        /// </summary>
        public bool SaveImageFile()
        {
            if (EditImageInfo.HasHeadImage)
            {
                var img = GetHeadImage(new Size((int)EditImageInfo?.ImageSize.Width, (int)EditImageInfo?.ImageSize.Height));
                if (img != null)
                {
                    // Unregistered copies get a logo stamped in the top-right corner. The logo is
                    // ZHlogoPrint when the language is ChineseSimplified and logoPrint otherwise,
                    // and its rectangle comes from CalcWatermarkImageBounds for that same logo.
                    if (!RegisterMgr.IsRegistered)
                    {
                        EditImageInfo.HeadImagePath = ImageHelper.SaveLetterboxedImageToTempFile(img, (int)EditImageInfo.ImageSize.Width, (int)EditImageInfo.ImageSize.Height,
                            AppSettings.Language == "ChineseSimplified" ? Resources.ZHlogoPrint : Resources.logoPrint ,CalcWatermarkImageBounds((AppSettings.Language == "ChineseSimplified" ? Resources.ZHlogoPrint : Resources.logoPrint)));
                    }
                    else
                    {
                        // Registered copies are saved without a logo: a null image and an empty
                        // rectangle.
                        EditImageInfo.HeadImagePath = ImageHelper.SaveLetterboxedImageToTempFile(img, (int)EditImageInfo.ImageSize.Width, (int)EditImageInfo.ImageSize.Height,null,Rectangle.Empty);//保存片头
                    }


                    
                    // An empty path means the save produced no file. The method returns false at
                    // once, so the closing card is not rendered after a failed opening card.
                    if (string.IsNullOrEmpty(EditImageInfo.HeadImagePath))
                    {
                        this.log.Error("Edit imag: Head image path create got ZERO.");
                        return false;
                    }
                    this.log.InfoFormat("Edit head temp imag: {0}.", EditImageInfo.HeadImagePath);
                }
            }
            else
            {
                // Clears the path so a disabled opening card does not point at an earlier
                // temporary file.
                EditImageInfo.HeadImagePath = "";
            }


            if (EditImageInfo.HasTailImage)
            {
                var img = GetTailImage(new Size((int)EditImageInfo?.ImageSize.Width, (int)EditImageInfo?.ImageSize.Height));
                if (img != null)
                {
                    if (!RegisterMgr.IsRegistered)
                    {
                        EditImageInfo.TailImagePath = ImageHelper.SaveLetterboxedImageToTempFile(img, (int)EditImageInfo.ImageSize.Width, (int)EditImageInfo.ImageSize.Height,
                           AppSettings.Language == "ChineseSimplified" ? Resources.ZHlogoPrint : Resources.logoPrint, CalcWatermarkImageBounds((AppSettings.Language == "ChineseSimplified" ? Resources.ZHlogoPrint : Resources.logoPrint)));
                    }
                    else
                    {
                        EditImageInfo.TailImagePath = ImageHelper.SaveLetterboxedImageToTempFile(img, (int)EditImageInfo.ImageSize.Width, (int)EditImageInfo.ImageSize.Height, null, Rectangle.Empty);
                    }

                    
                    if (string.IsNullOrEmpty(EditImageInfo.TailImagePath))
                    {
                        this.log.Error("Edit imag: Tail image path create got ZERO.");
                        return false;
                    }
                    this.log.InfoFormat("Edit tail temp imag: {0}.", EditImageInfo.TailImagePath);
                }
            }
            else
            {
                EditImageInfo.TailImagePath = "";
            }
           
            return true;
        }

        /// <summary>
        /// The command parameter selects the target: "head" or "tail". Any other value still opens
        /// the dialog, but the chosen file is discarded. When the current image exists, the dialog
        /// starts in that image's folder.
        /// </summary>
        public void SelectImageFileCommandImp(string para)
        {

            string destName = para;
            String pvFile = null;
            string ori_path = null;
            if (destName == "head")
            {
                pvFile = HeadImagePath;

            }
            else if (destName == "tail")
            {
                pvFile = TailImagePath;
            }


            if (File.Exists(pvFile))
            {
                ori_path = Path.GetDirectoryName(pvFile);
            }
           
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.Filter = "Image Files|*.png;*.jpg";
            dlg.CheckFileExists = true;
            dlg.Multiselect = false;
            if (Directory.Exists(ori_path))
            {
                dlg.InitialDirectory = ori_path;
            }
            var res = dlg.ShowDialog();
            if (!res.GetValueOrDefault())
            {
                return;
            }
            // Multiselect is off, so the first entry of FileNames is the single chosen file.
            var path = dlg.FileNames[0];//新地址
            if (destName == "head")
            {
                this.HeadImagePath = path;
            }
            else if (destName == "tail")
            {
                this.TailImagePath = path;
            }
        }

        /// <summary>
        /// 获取片头图片
        /// </summary>
        /// <param name="screenSize"></param>
        /// <returns></returns>
        Image GetHeadImage(Size screenSize)
        {
            
            // Starts from the bundled videoBg resource and switches to
            // EditImageInfo.HeadBackImagePath when that file exists. That path is assigned by
            // OnOK, so rendering follows the background saved at OK, not HeadImagePath.
            Bitmap backImage = new Bitmap(Resources.videoBg);
            
            if (File.Exists(EditImageInfo.HeadBackImagePath))
            {
                backImage = new Bitmap(EditImageInfo.HeadBackImagePath);
            }


            bool defaultFont;
            Font titleFont;
            Font subTitleFont;

            // Uses the family stored in AppSettings.Font: a 134 px bold title and a 50 px regular
            // subtitle. If the name is missing from FontSetDic, the lookup throws and the catch
            // uses the caption font at the same pixel sizes in its default style. It sets
            // defaultFont to true for the image helper.
            try
            {
                var fontFamily = FontSetDic[AppSettings.Font];
                titleFont = new Font(fontFamily, 134f, System.Drawing.FontStyle.Bold, GraphicsUnit.Pixel);
                subTitleFont = new Font(fontFamily, 50f, System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel);
                defaultFont = false;
            }
            catch
            {
                var font = System.Drawing.SystemFonts.CaptionFont.FontFamily.Name;
                titleFont = new Font(font, 134f, GraphicsUnit.Pixel);
                subTitleFont = new Font(font, 50f, GraphicsUnit.Pixel);
                defaultFont = true;
            }

            return ImageHelper.CreatTitleAndCreditsImage(screenSize, backImage, EditImageInfo.HeadImageTitleStr, EditImageInfo.HeadImageSubTitleStr, titleFont, subTitleFont, defaultFont);
        }

        /// <summary>
        /// 获取片尾图片
        /// </summary>
        /// <param name="screenSize"></param>
        /// <returns></returns>
        Image GetTailImage(Size screenSize)
        {
            // Same steps as GetHeadImage, but with the closing card's background path and texts.
            Bitmap backImage = new Bitmap(Resources.videoBg);
            if (File.Exists(EditImageInfo.TailBackImagePath))
            {
                backImage = new Bitmap(EditImageInfo.TailBackImagePath);
            }

            bool defaultFont;
            Font titleFont;
            Font subTitleFont;

            try
            {
                var fontFamily = FontSetDic[AppSettings.Font];
                titleFont = new Font(fontFamily, 134f, System.Drawing.FontStyle.Bold, GraphicsUnit.Pixel);
                subTitleFont = new Font(fontFamily, 50f, System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel);
                defaultFont = false;
            }
            catch (Exception)
            {
                var font = System.Drawing.SystemFonts.CaptionFont.FontFamily.Name;
                titleFont = new Font(font, 134f, GraphicsUnit.Pixel);
                subTitleFont = new Font(font, 50f, GraphicsUnit.Pixel);
                defaultFont = true;
            }

            return ImageHelper.CreatTitleAndCreditsImage(screenSize, backImage, EditImageInfo.TailImageTitleStr, EditImageInfo.TailImageSubTitleStr, titleFont, subTitleFont, defaultFont);
        }

        /// <summary>
        /// 计算水印的Bounds
        /// </summary>
        /// <param name="image"></param>
        /// <returns></returns>
        Rectangle CalcWatermarkImageBounds(Image image)
        {
            // Sizes the logo by video width: width/5 above 360 px, 140 px above 180 px, and
            // otherwise the width minus a 14 px margin. The height follows the logo's aspect ratio
            // and is capped at half the video height, with the width rescaled. For example, a
            // 400x100 logo on 1920x1080 gives 384x96 at x = 1920-14-384 = 1522, y = 14.
            Size imgSize = image.Size;
            float imgRatio = (float)imgSize.Width / (float)imgSize.Height;

            int width = (int)EditImageInfo.ImageSize.Width - 14;
            if (EditImageInfo.ImageSize.Width > 360)
            {
                width = (int)EditImageInfo.ImageSize.Width / 5;
            }
            else if (EditImageInfo.ImageSize.Width > 180)
            {
                width = 140;
            }

            int height = (int)(width / imgRatio);
            // For example, a 100x100 logo on a 1920x200 video first gets 384x384. The height is
            // then capped to 100 and the width rescaled to 100.
            if (height > EditImageInfo.ImageSize.Height / 2)
            {
                height = (int)EditImageInfo.ImageSize.Height /2;
                width = (int)(height * imgRatio);
            }

            return new Rectangle((int)EditImageInfo.ImageSize.Width - 14 - width, 14, width, height);
        }

        /// <summary>
        /// Commits the dialog. It blanks unchanged placeholders, stores the backgrounds, deletes
        /// the previous card files, persists and resolves the font, and then defers to the base
        /// OnOK.
        /// </summary>
        protected override bool OnOK()
        {
            // Any text equal to the placeholder is stored as "", including one the user typed
            // identically.
            EditImageInfo.HeadImageTitleStr = EditImageInfo.HeadImageTitleStr == DefaultTitle ? "" : EditImageInfo.HeadImageTitleStr;
            EditImageInfo.HeadImageSubTitleStr = EditImageInfo.HeadImageSubTitleStr == DefaultSubTitle ? "" : EditImageInfo.HeadImageSubTitleStr;

            EditImageInfo.TailImageTitleStr = EditImageInfo.TailImageTitleStr == DefaultTitle ? "" : EditImageInfo.TailImageTitleStr;
            EditImageInfo.TailImageSubTitleStr = EditImageInfo.TailImageSubTitleStr == DefaultSubTitle ? "" : EditImageInfo.TailImageSubTitleStr;

            EditImageInfo.HeadBackImagePath = HeadImagePath;
            EditImageInfo.TailBackImagePath = TailImagePath;

            //生成的加工会片尾图片临时文件，如在外围改变其主题，则在此删除
            if (!string.IsNullOrEmpty(EditImageInfo.HeadImagePath))
                FileDirectoryHelper.TryDelFile(EditImageInfo.HeadImagePath);

            // After deletion, HeadImagePath and TailImagePath still name the removed files until
            // SaveImageFile assigns new ones.
            if (!string.IsNullOrEmpty(EditImageInfo.TailImagePath))
                FileDirectoryHelper.TryDelFile(EditImageInfo.TailImagePath);

            // The selection is persisted only on change. An empty font is then replaced by the
            // caption font, which is also used when the name is not among the installed families.
            if (!FontSetComboxSelectValue.Equals(AppSettings.Font))
            {
                AppSettings.Font = FontSetComboxSelectValue;
                AppSettings.SaveConfig();
            }
            if (string.IsNullOrWhiteSpace(AppSettings.Font))
            {
                AppSettings.Font = System.Drawing.SystemFonts.CaptionFont.FontFamily.Name;
                AppSettings.SaveConfig();
            }
            System.Drawing.FontFamily selectedFontFamily;
            if (!this.FontSetDic.TryGetValue(AppSettings.Font, out selectedFontFamily))
                selectedFontFamily = System.Drawing.SystemFonts.CaptionFont.FontFamily;
            // Both cards receive the same family: the installed one matching AppSettings.Font, or
            // the caption font family.
            EditImageInfo.HeadFontFamily = selectedFontFamily;
            EditImageInfo.TailFontFamily = selectedFontFamily;
            return base.OnOK();
        }
    }
}
