using System.Net.Http;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Writes a reply body to a file, replacing any file at that path; the task's result is the
    /// full path of the written file.
    /// </summary>
    public class FileDownloader
    {
        public async Task<object> DownloadAsync(HttpContent content, string filePath)
        {
            await content.ReadAsFileAsync(filePath, true).ConfigureAwait(false);
            return System.IO.Path.GetFullPath(filePath);
        }
    }
}
