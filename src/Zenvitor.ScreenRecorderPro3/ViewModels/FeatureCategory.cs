using System;
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>A group of the file list's editor toolbox, named by a language key.</summary>
    class FeatureCategory : ObservableObject
    {
        private readonly string nameKey;

        public FeatureCategory(string nameKey)
        {
            this.nameKey = nameKey;
            name = Localization.Localization.Get(nameKey);
        }

        public bool ShowNewBadge { get; set; }
        public ObservableCollection<LightEditorFunction> Features { get; set; } = new ObservableCollection<LightEditorFunction>();

        private string name;
        public string Name
        {
            get { return name; }
            private set { Set(ref name, value); }
        }

        public void UpdateLanguge()
        {
            Name = Localization.Localization.Get(nameKey);
            foreach (var feature in Features)
                feature.UpdateLanguge();
        }
    }

    /// <summary>
    /// A function of the toolbox: its name key, its icon file name (Resources/Images), the file
    /// kinds it takes and what it does.
    /// </summary>
    class LightEditorFunction : ObservableObject
    {
        private readonly string nameKey;

        public LightEditorFunction(string nameKey)
        {
            this.nameKey = nameKey;
            name = Localization.Localization.Get(nameKey);
        }

        public string Icon { get; set; }
        public MaterialType[] SupportFiles { get; set; }
        public Action Action { get; set; }

        private string name;
        public string Name
        {
            get { return name; }
            private set { Set(ref name, value); }
        }

        public void UpdateLanguge()
        {
            Name = Localization.Localization.Get(nameKey);
        }
    }
}
