/*
 * Opens an embedded resource of the executing assembly by name suffix; Single throws when no
 * manifest name, or more than one, ends with it.
 */
using System;
using System.Linq;
using System.Reflection;

namespace Elnerex.Wildcat.RestClient.Utils
{
  internal static class ResoureUtilities
  {
    internal static System.IO.Stream GetEmbeddedResourceStream(string resourceName)
    {
      var assembly = Assembly.GetExecutingAssembly();
      var name = assembly.GetManifestResourceNames().Single(s => s.EndsWith(resourceName));
      return assembly.GetManifestResourceStream(name);
    }
  }
}
