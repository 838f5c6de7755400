namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// State of a cloud recognition task: polling goes on while Waiting or Processing, Success
    /// ends it with a result, a negative state is a failure.
    /// </summary>
    public enum RecognitionStatueType
    {
        Waiting = 0,
        Success = 1,
        Completed = 1,
        Processing = 2,
        TaskErrorNoSpeech = -2,
        TaskErrorSpeechTimeout = -3,
    }
}
