// Stand-in for the host program's installer: the machine registry entries that an installed host has
// (HKLM\Software\Elnerex\MindManager\<major version>), pointing at the stylesheets of its XSLT folder.
// The runner and the tests write them, as installing the host would.
using Microsoft.Win32;

namespace Elnerex.MindManager.Interop
{
    public static class HostInstall
    {
        /// <summary>The host's machine key for the given application's major version.</summary>
        public static string RegistryLocation(Application application)
        {
            return @"Software\Elnerex\MindManager\" + application.Version.Split('.')[0];
        }

        /// <summary>Registers the OPML stylesheet (XSLT\OPML\&lt;language&gt;\MapToOpml.xsl of the install folder).</summary>
        public static void Register(Application application)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(RegistryLocation(application) + @"\Export\OPML"))
            {
                key.SetValue("XslFile", "MapToOpml.xsl");
                key.SetValue("XslFolder", "OPML");
            }
        }
    }
}
