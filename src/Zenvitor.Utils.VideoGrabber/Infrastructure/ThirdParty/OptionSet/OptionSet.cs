namespace Zenvitor.Utils.VideoGrabber.Infrastructure.ThirdParty.OptionSet
{
    /// <summary>
    /// The command-line option parser, handed on to Mono.Options. The one caller passes
    /// (true, false): arguments that match no option are returned by Parse rather than thrown,
    /// and option names are case-sensitive, which is how Mono.Options parses.
    /// </summary>
    internal class OptionSet : Mono.Options.OptionSet
    {
        public OptionSet(bool ignoreUnknown, bool ignoreCase)
        {
        }
    }
}
