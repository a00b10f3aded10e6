/*
 * Exposes one call that runs Appearence.InitializeUi for WPF interface setup.
 */
using System.Windows;

using Elnerex.IO.Utilities;
using Elnerex.MindManager;
using Elnerex.UI.WPF;

namespace Elnerex.Wildcat.RestClient.Utils
{
  internal class UIUtilities
  {
    internal static void InitializeWpfUi()
    {
      Appearence.InitializeUi();
    }
  }
}
