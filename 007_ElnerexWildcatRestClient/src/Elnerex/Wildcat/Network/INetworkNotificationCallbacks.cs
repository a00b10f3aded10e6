/*
 * Callbacks that receive the new network availability flag and a no-network interval value.
 */
namespace Elnerex.Wildcat.Network
{
    public interface INetworkNotificationCallbacks
    {
        void OnNetworkAvailabilityChanged(bool isAvailable);
        void OnNoNetworkTimer(double noNetworkInterval);
    }
}
