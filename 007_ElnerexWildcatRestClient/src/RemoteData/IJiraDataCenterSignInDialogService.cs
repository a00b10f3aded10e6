/*
 * Sign-in dialog service with a single call that starts site navigation.
 */
using Elnerex.UI.WPF;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IJiraDataCenterSignInDialogService : IDialogService
    {
        void StartSiteNavigation();
    }
}
