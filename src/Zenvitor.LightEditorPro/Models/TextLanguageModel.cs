/*
 * Plain data shapes for text-to-speech replies: language lists, voice lists, a created task id,
 * and task status with progress and a result file. Members keep lower-case names with underscores,
 * such as language_remark and task_id, so renaming one changes the key that a name-based
 * serializer matches.
 */
namespace Zenvitor.LightEditorPro.Models
{
    public class LanguageVoiceListData
    {
        public LanguageVoiceData[] items;
    }
    //文本转语音言取language列表
    public class LanguageVoiceData
    {
        public string language { get; set; }

        public string language_remark { get; set; }
       
        public string voice { get; set; }

        
    }




    
    //文本转语音取voice列表
    public class VoiceListData
    {
        public VoiceData[] items;
    }

    //文本转语音取voice列表
    public class VoiceData
    {

        public string language_remark { get; set; }

        public string voice { get; set; }

        public string text { get; set; }

        public string url { get; set; }
    }




    //文本转语音任务创建
    public class TextToAudioTask
    {
        public string task_id { get; set; }

    }


    //文本转语音任务查询
    public class TextToAudioTaskInfo
    {
        public int state { get; set; }

        public int progress { get; set; }

        public string task_id { get; set; }

        public string file { get; set; }
    }

}
