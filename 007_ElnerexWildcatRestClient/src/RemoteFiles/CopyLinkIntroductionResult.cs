/*
 * Two flags, settable only inside this assembly, returned after the copy-link introduction dialog.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class CopyLinkIntroductionResult
    {
        public bool CopyLink { get; internal set; }
        public bool ShareMindManagerCloud { get; internal set; }
    }
}
