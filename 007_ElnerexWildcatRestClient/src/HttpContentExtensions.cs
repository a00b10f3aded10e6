/*
 * Reads HTTP response bodies as Json.NET objects or into a file, and adds file and string parts to
 * multipart form uploads. Both JSON readers go through ReadAsync, which reads the whole body as
 * one string and hands it to a parser, so a read or parse failure surfaces as a faulted task.
 * AddFileContent holds a lock shared by all callers in the process, so concurrent uploads add
 * their file parts one at a time.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
    internal static class HttpContentExtensions
    {
        #region Private Properties
        
        /// <summary>
        /// One lock object shared by every AddFileContent call, whichever multipart content it
        /// fills.
        /// </summary>
        private static readonly object _locker = new object();
        
        #endregion

        #region Public Methods
        
        public static Task<JObject> ReadAsJObjectAsync(this HttpContent content)
        {
            return content.ReadAsync<JObject>(JObject.Parse);
        }

        public static Task<JArray>ReadAsJArrayAsync(this HttpContent content)
        {
            return content.ReadAsync<JArray>(JArray.Parse);
        }

        public static void AddFileContent(this MultipartFormDataContent content, string filePath)
        {
            lock (_locker)
            {
                Trace.WriteLine("HttpContentExtensions.AddFileContent started");
                FileInfo fileInfo = new FileInfo(filePath);
                string fileName = fileInfo.Name;

                // The whole file is read into memory at once and sent as part "contents" under its
                // short name; for example, C:\in\a.pdf is sent as a.pdf.
                ByteArrayContent file = new ByteArrayContent(File.ReadAllBytes(fileInfo.FullName));
                file.Headers.Add("Content-Type", "application/binary");
                content.Add(file, "contents", fileName);
                Trace.WriteLine("HttpContentExtensions.AddFileContent ended");
            }
        }

        public static Task ReadAsFileAsync(this HttpContent content, string filename, bool overwrite)
        {
            string pathname = Path.GetFullPath(filename);
            // When overwrite is false, an existing file makes the method throw directly rather
            // than return a faulted task; otherwise FileMode.Create truncates the file.
            if (!overwrite && File.Exists(filename))
            {
                throw new InvalidOperationException(string.Format("File {0} already exists.", pathname));
            }

            FileStream fileStream = null;
            try
            {
                fileStream = new FileStream(pathname, FileMode.Create, FileAccess.Write, FileShare.None);
                // The continuation runs whether the copy succeeds or fails, so the file handle is
                // always released. A copy error is rethrown after the close, so the returned task faults.
                return content.CopyToAsync(fileStream).ContinueWith(copyTask =>
                {
                    fileStream.Close();
                    copyTask.GetAwaiter().GetResult();
                });
            }
            catch
            {
                if (fileStream != null)
                {
                    fileStream.Close();
                }

                throw;
            }
        }

        public static void AddStringConent(this MultipartFormDataContent content, string contentString, string name)
        {
            content.Add(new StringContent(contentString), name);
        }
        
        #endregion

        #region Private Methods
        
        private static Task<T> ReadAsync<T>(this HttpContent content, Func<string,T> Parse)
        {
            return content.ReadAsStreamAsync().ContinueWith<T>(t =>
            {
                // If ReadAsStreamAsync failed, t.Result throws inside the continuation and the
                // returned task faults with that error; disposing the reader also closes the
                // stream.
                using (StreamReader reader = new StreamReader(t.Result))
                {
                    return Parse(reader.ReadToEnd());
                }
            });
        }
        
        #endregion
    }
}
