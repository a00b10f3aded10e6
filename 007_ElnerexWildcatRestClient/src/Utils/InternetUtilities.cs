/*
 * Reports whether the machine has network connectivity. It asks WinINet's
 * InternetGetConnectedState first and falls back to NetworkInterface.GetIsNetworkAvailable when
 * the DLL cannot be loaded. The flag enum lists state bits the call writes out, but only the
 * call's boolean result is used.
 */
using System;
using System.Runtime.InteropServices;

namespace Elnerex.Wildcat.RestClient.Utils
{
  internal class InternetUtilities
  {
    [Flags]
    private enum InternetConnectionState : int
    {
      INTERNET_CONNECTION_MODEM = 0x1,
      INTERNET_CONNECTION_LAN = 0x2,
      INTERNET_CONNECTION_PROXY = 0x4,
      INTERNET_CONNECTION_MODEM_BUSY = 0x8,
      INTERNET_RAS_INSTALLED = 0x10,
      INTERNET_CONNECTION_OFFLINE = 0x20,
      INTERNET_CONNECTION_CONFIGURED = 0x40,
    }

    [DllImport("wininet.dll", SetLastError = true)]
    private static extern bool InternetGetConnectedState(out int lpdwFlags, int dwReserved);

    internal static bool IsInternetAvailable()
    {
      try
      {
        return InternetGetConnectedState(out int flags, 0);
      }
      catch (DllNotFoundException)
      {
        // No WinINet (Mono off Windows): the system's own view of the network.
        return System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable();
      }
    }
  }
}
