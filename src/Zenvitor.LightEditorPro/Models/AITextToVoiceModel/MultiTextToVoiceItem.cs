/*
 * Wraps a SpeechMultipleData response as an editable multi-speaker text-to-voice item. Contents,
 * Characters and BackgroundMusic are observable, and the stored Synthesis request shares the
 * content and character collections created in the constructor. Reading Synthesis copies each
 * content's mapped character, its voice and the current background music into that request. Any
 * change to the contents collection recomputes whether items can still be merged or added, within
 * a 12000-character total.
 */
using Zenvitor.CommUtilities.Native;
using GalaSoft.MvvmLight;
using RecCloud.WebServer.Model.AITextToVoice;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;

namespace Zenvitor.LightEditorPro.Models.AITextToVoiceModel
{
    public class MultiTextToVoiceItem : ObservableObject
    {
        private readonly SpeechMultipleData multipleResult;

        private Synthesis synthesis;

        /// <summary>
        /// Reading this property rewrites the stored Synthesis in place. Each content's character
        /// and voice are copied from its MapCharacter. The music fields are taken from
        /// BackgroundMusic, or reset to empty strings and volume 50 when there is none. The setter
        /// stores a value without this sync.
        /// </summary>
        public Synthesis Synthesis
        {
            get
            {
                foreach (var content in synthesis.contents)
                {
                    content.character = content.MapCharacter.Character;
                    content.voice = content.MapCharacter.Voice;
                }
                if (BackgroundMusic != null)
                {
                    synthesis.background_music.Title = BackgroundMusic.title;
                    synthesis.background_music.Url = BackgroundMusic.oss_uri;
                    synthesis.background_music.Volume = BackgroundMusic.ItemVolume;
                }
                else {
                    synthesis.background_music.Title = string.Empty;
                    synthesis.background_music.Url = string.Empty;
                    synthesis.background_music.Volume = 50;
                }
                return synthesis;
            }
            set
            {
                synthesis = value;
            }
        }

        public string Language { get; set; }

        private ObservableCollection<ContentItem> contents;

        /// <summary>
        /// Setting a new collection subscribes to its changes and immediately recomputes merge and
        /// add availability for its items.
        /// </summary>
        public ObservableCollection<ContentItem> Contents
        {
            get
            {
                return contents;
            }
            set
            {
                Set(ref contents, value);
                if (contents != null)
                {
                    contents.CollectionChanged += Contents_CollectionChanged;
                }
                UpdateContentsMergeStatus();
            }
        }

        private ContentItem selectedContentItem;

        public ContentItem SelectedContentItem
        {
            get
            {
                return selectedContentItem;
            }

            set
            {
                Set(ref selectedContentItem, value, "SelectedContentItem");
            }
        }

        private ObservableCollection<CharacterItem> characters;
        public ObservableCollection<CharacterItem> Characters
        {
            get
            {
                return characters;
            }

            // Replacing Characters remaps every content to an entry of the new collection, so
            // Contents must already be set; the constructor assigns Contents first for this
            // reason.
            set
            {
                Set(ref characters, value, "Characters");
                RefreshContentCharacter();
            }
        }

        private void RefreshContentCharacter()
        {
            //发音人切换
            foreach (var item in Contents)
            {
                // The match is by equality of the content's character string with
                // CharacterItem.Character; the first match is used, and no match leaves
                // MapCharacter null.
                item.MapCharacter = Characters.FirstOrDefault(c => item.character.Equals(c.Character));
            }
        }

        private BackgroundMusic backgroundMusic;

        public BackgroundMusic BackgroundMusic
        {
            get
            {
                return backgroundMusic;
            }
            set
            {
                Set(ref backgroundMusic, value, "BackgroundMusic");
            }
        }

        public MultiTextToVoiceItem(SpeechMultipleData multipleResult)
        {
            this.Language = multipleResult.language;
            this.Contents = new ObservableCollection<ContentItem>(multipleResult.contents);
            this.Contents.CollectionChanged += Contents_CollectionChanged;
            this.Characters = new ObservableCollection<CharacterItem>(multipleResult.characters);
            this.multipleResult = multipleResult;

            if (multipleResult.background_music != null)
            {
                // The request shares the Contents and Characters collection instances, so edits
                // inside them reach Synthesis; assigning new collections to those properties later
                // does not update these references.
                this.synthesis = new Synthesis()
                {
                    app_lang = Lang.GetLangCode(AppSettings.Language),
                    characters = this.Characters,
                    contents = this.Contents,
                    format= "mp3",
                    background_music = new BackgroundMusicParams
                    {
                        Url = multipleResult.background_music.url,
                        Volume = multipleResult.background_music.ItemVolume,
                        Title = multipleResult.background_music.title
                    },
                    task_id = multipleResult.task_id
                };
            }
            else
            {
                this.synthesis = new Synthesis()
                {
                    app_lang = Lang.GetLangCode(AppSettings.Language),
                    characters = this.Characters,
                    contents = this.Contents,
                    format = "mp3",
                    background_music = new BackgroundMusicParams
                    {
                        Url = string.Empty,
                        Volume = 50,
                        Title = string.Empty
                    },
                    task_id = multipleResult.task_id
                };
            }
            // This may be null, in which case the Synthesis getter sends empty music fields.
            BackgroundMusic = multipleResult.background_music;
        }

        private void Contents_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            UpdateContentsMergeStatus();
        }

        /// <summary>
        /// Adding and merging stay enabled only while the total text length of all contents is
        /// below 12000 characters, and merge is always off on the last item. Example: lengths 5000,
        /// 4000 and 2999 sum to 11999, so all three can add and the first two can merge; at 12000
        /// or more every flag is false. A null or empty collection leaves the flags untouched.
        /// </summary>
        public void UpdateContentsMergeStatus()
        {
            //合成时检查是否能合并
            const int allContent = 12000;

            if (contents != null && contents.Count > 0)
            {
                int remain = 0;
                foreach (var item in contents)
                {
                    remain += item.Content.Length;
                }
                bool isEnabled = remain < allContent;

                for (int i = 0; i < contents.Count; i++)
                {
                    contents[i].MergeIsEnabled = isEnabled && i < contents.Count - 1;
                    contents[i].AddIsEnabled = isEnabled;
                }
            }
        }
    }

}
