/*
 * Bindable folder entry whose DisplayName setter stores a shortened form of long paths when Id is
 * 1, and sets IsShowFloderTip to show whether it shortened. Set raises PropertyChanged for each
 * property. Because the setter reads Id at that moment, Id must be assigned before DisplayName for
 * shortening to apply.
 */
using System;
using System.Linq;

namespace Zenvitor.LightEditorPro.Models
{
    public class FolderSetting : GalaSoft.MvvmLight.ViewModelBase 
    {
        string folder;
        public string Folder
        {
            get
            {
                return folder;
            }
            set
            {
                Set(() => Folder, ref folder, value);
            }
        }

        string displayName;
        public string DisplayName
        {
            get
            {
                return displayName;
            }
            set
            {
                Set(() => DisplayName, ref displayName, SetDisplayName(value));
            }
        }
        int id;
        public int Id
        {
            get
            {
                return id;
            }
            set
            {
                Set(() => Id, ref id, value);
            }
        }
        bool isShowFloderTip = false;
        public bool IsShowFloderTip
        {
            get
            {
                return isShowFloderTip;
            }
            set
            {
                Set(() => IsShowFloderTip, ref isShowFloderTip, value);
            }
        }

        /// <summary>
        /// Drops the second-to-last segment until the path is at most 23 characters, then puts
        /// "..." before the last one. E.g., D:\aaaa\bbbb\cccc\dddd\eeee (27 characters) loses dddd
        /// (leaving 22) and becomes D:\aaaa\bbbb\cccc\...\eeee, which is 26. With two segments
        /// left, the loop ends by clearing filePath.
        /// </summary>
        string SetDisplayName(string value)
        {
            if (Id == 1)
            {
                if (value.Length > 23)
                {
                    IsShowFloderTip = true;
                    int n = 0;
                    var f = value.ToString().Split(new string[] { "\\" }, StringSplitOptions.None).ToList();
                    string filePath = value;
                    while (filePath.Length > 23)
                    {
                        n = f.Count;
                        if (n > 2)
                        {
                            f.RemoveAt(f.Count() - 2);
                            filePath = String.Join("\\", f);
                        }
                        else
                        {
                            filePath = "";
                        }
                    }
                    f.Insert(f.Count - 1, "...");
                    return String.Join("\\", f);
                }
            }
            IsShowFloderTip = false;
            return value;
        }

        /// <summary>
        /// Text conversions of the object yield the stored, possibly shortened, name.
        /// </summary>
        public override string ToString()
        {
 	        return DisplayName;
        }

    }
}
