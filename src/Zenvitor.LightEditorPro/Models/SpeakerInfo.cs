/*
 * Holds one speaker or voice choice. The speaker id, voice and locale code are plain
 * auto-properties, and there are observable flags for selection, editing, deletion, adding and
 * ordering. Each observable setter calls Set with broadcast false, so only PropertyChanged is
 * raised. ToString returns Title for display.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Models;
using GalaSoft.MvvmLight;
using log4net;
using System;
using System.Linq;

namespace Zenvitor.LightEditorPro.Models
{
    public class SpeakerInfo : ViewModelBase
    {
        /// <summary>
        /// These plain auto-properties raise no change notification when set, unlike the properties
        /// below.
        /// </summary>
        public string speaker { get; set; } = "";
        public string voice { get; set; } = "";
        private int volume = 100;
        public string language_local_code { get; set; } = "";

        /// <summary>
        /// Parses the number left after removing the text "speaker", so "speaker3" gives 3. Text
        /// without "speaker", or with a non-integer remainder such as "speakerA", yields 0. A null
        /// speaker throws inside the try and also yields 0.
        /// </summary>
        public int SpeakerIndex
        {
            get
            {
                int speakerIndex = 0;
                try
                {
                    if (speaker.Contains("speaker"))
                    {
                        speakerIndex = int.Parse(speaker.Replace("speaker", ""));
                    }
                }
                catch(Exception)
                {

                }
                return speakerIndex;
            }
        }

        public int Volume
        {
            get
            {
                return volume;
            }
            set
            {
                Set(ref volume, value, false);
            }
        }

        private string title = "";
        public string Title
        {
            get { return title; }
            set { Set(ref title, value, false); }
        }

        private bool isSelected = false;
        public bool IsSelected
        {
            get
            {
                return isSelected;
            }
            set { Set(ref isSelected, value, false); }
        }

        private bool canDelete = false;
        public bool CanDelete
        {
            get { return canDelete; }
            set { Set(ref canDelete, value, false); }
        }

        private int orderIndex = 0;
        public int OrderIndex
        {
            get { return orderIndex; }
            set { Set(ref orderIndex, value, false); }
        }

        private bool isAdd = false;
        public bool IsAdd
        {
            get { return isAdd; }
            set { Set(ref isAdd, value, false); }
        }

        private bool canEdit = false;
        public bool CanEdit
        {
            get { return canEdit; }
            set { Set(ref canEdit, value, false); }
        }

        public override string ToString()
        {
            return Title;
        }
    }
}
