/*
 * Holds one chat exchange as bindable state. Every setter goes through MvvmLight's Set, which
 * stores the value and raises PropertyChanged under the given name only when the new value
 * differs, so assigning the same value again does not refresh the view.
 */
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models.AIVoiceToTextModel.AIDialogue
{
    /// <summary>
    /// State of one assistant chat exchange, with the prompt, the answer, and the progress,
    /// animation and error flags the view binds to.
    /// </summary>
    public class UIMessage : ObservableObject
    {
        private bool errored = false;
        public bool Errored
        {
            get
            {
                return this.errored;
            }

            set
            {
                // The explicit property names must match the property names, or bound views will
                // not refresh.
                Set(ref this.errored, value, "Errored");
            }
        }

        /// <summary>
        /// Answer and Prompt start null until assigned, so bound views receive null, not an empty
        /// string.
        /// </summary>
        private string answer;
        public string Answer
        {
            get
            {
                return this.answer;
            }

            set
            {
                Set(ref this.answer, value, "Answer");
            }
        }

        private string prompt;
        public string Prompt
        {
            get
            {
                return this.prompt;
            }

            set
            {
                Set(ref this.prompt, value, "Prompt");
            }
        }

        /// <summary>
        /// MessageId is stored and announced like the other fields; nothing here checks it for null
        /// or uniqueness.
        /// </summary>
        private string messageId;
        public string MessageId
        {
            get
            {
                return this.messageId;
            }

            set
            {
                Set(ref this.messageId, value, "MessageId");
            }
        }

        /// <summary>
        /// Unlike the other flags this one has no initializer, but a bool field still starts false,
        /// so the progress flag starts off.
        /// </summary>
        private bool progressIsVisibility;

        public bool ProgressIsVisibility
        {
            get
            {
                return this.progressIsVisibility;
            }

            set
            {
                Set(ref this.progressIsVisibility, value, "ProgressIsVisibility");
            }
        }

        private bool imgGifVisibility = false;
        public bool ImgGifVisibility
        {
            get
            {
                return this.imgGifVisibility;
            }

            set
            {
                Set(ref this.imgGifVisibility, value, "ImgGifVisibility");
            }
        }
    }
}
