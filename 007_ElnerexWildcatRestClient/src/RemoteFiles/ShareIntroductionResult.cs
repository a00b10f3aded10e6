/*
 * Holds two flags that only code in this assembly can set but any caller can read.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class ShareIntroductionResult
    {
        public bool AllowShare { get; internal set; }
        public bool DontShowAgain { get; internal set; }
    }
}
