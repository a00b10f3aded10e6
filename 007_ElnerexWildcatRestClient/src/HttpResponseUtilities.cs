using Microsoft.Http;
using System.Runtime.Serialization.Json;
using System.IO;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Wildcat Rest API Access
    /// </summary>
    static class HttpResponseUtilities
    {
        /// <summary>
        /// Given the content of an HttpResponse that is a file's content,
        /// download the file at the given file path.
        /// An existing file is replaced. An exception is thrown if there is a problem
        /// reading or writing the file.
        /// </summary>
        /// <param name="httpContent">The response content from the Wildcat Rest Server.</param>
        /// <param name="filePath">The destination path for the file</param>
        public static void DownloadFile(HttpContent httpContent, string filePath)
        {
            // The existing file is deleted first; any IO exception goes to the caller.
            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }

            using (FileStream fileStream = new FileStream(filePath, System.IO.FileMode.Create))
            {
                httpContent.WriteTo(fileStream);
            }
        }
    }
}
