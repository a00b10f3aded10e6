using System;

namespace DraraVan.Connectors
{
    public class General
    {
        /// <summary>
        /// The Uri of a container (a site) as the services are reached from it: without query or fragment and
        /// ending in "/", so that "_vti_bin/..." can be appended.
        /// </summary>
        public static Uri EnsureContainerUri(Uri uri)
        {
            if (uri == null)
                return null;
            string path = uri.GetLeftPart(UriPartial.Path);
            if (!path.EndsWith("/"))
                path += "/";
            return new Uri(path);
        }
    }
}
