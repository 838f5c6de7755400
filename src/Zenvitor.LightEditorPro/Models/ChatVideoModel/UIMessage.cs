/*
 * Represents one chat entry in the list: the user prompt, the AI answer, an error flag, a
 * loading-image flag, the server id and an integer timestamp. Each property raises change
 * notification through ObservableObject, so the view refreshes as ChatVideoDetail appends streamed
 * chunks to Answer.
 */
using System.Windows;
using System.Windows.Threading;
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models.ChatVideoModel
{
    /// <summary>
    /// UI界面用到的 Message
    /// </summary>
    public class UIMessage : ObservableObject
    {
        /// <summary>
        /// AI回答
        /// </summary>
        string answer;
        public string Answer
        {
            get => answer;
            set => Set(ref answer, value);
        }

        private bool errored = false;

        /// <summary>
        /// 是否发生错误
        /// </summary>
        public bool Errored
        {
            get => errored;
            set => Set(ref errored, value);
        }

        /// <summary>
        /// 用户输入
        /// </summary>
        string prompt;
        public string Prompt
        {
            get => prompt;
            set => Set(ref prompt, value);
        }

        /// <summary>
        /// ID
        /// </summary>
        string conversation_id;
        /// <summary>
        /// Holds the server task_id or message_id; it is used to de-duplicate history, to retry in
        /// place and to delete.
        /// </summary>
        public string Conversation_id
        {
            get => conversation_id;
            set => Set(ref conversation_id, value);
        }

        /// <summary>
        /// 动图
        /// </summary>
        bool progressIsVisibility;
        public bool ProgressIsVisibility
        {
            get => progressIsVisibility;
            set => Set(ref progressIsVisibility, value);
        }

        bool imgGifVisibility = false;
        /// <summary>
        /// True while waiting for the first streamed chunk; cleared when it arrives or the request
        /// ends.
        /// </summary>
        public bool ImgGifVisibility
        {
            get => imgGifVisibility;
            set => Set(ref imgGifVisibility, value);
        }

        Visibility isPromptVisibility;
        public Visibility IsPromptVisibility
        {
            // Computed from Prompt on each read, giving Collapsed for null or empty; assigning a
            // different value only raises change notification, so bindings read the value again.
            get => string.IsNullOrEmpty(Prompt) ? Visibility.Collapsed : Visibility.Visible;
            set => Set(ref isPromptVisibility, value);
        }


        int time;
        /// <summary>
        /// 时间戳
        /// </summary>
        public int Time
        {
            // New messages get a local timestamp, and loaded history takes created_at.
            get => time;
            set => Set(ref time, value);
        }
    }

}
