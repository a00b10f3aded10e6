using System.Collections.Generic;
using System.IO;
using System.Text;
using Elnerex.Wildcat.RestClient.Properties;
using System.Threading.Tasks;
using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{

    public static class RemoteFileUtils
    {
        /// <summary>
        /// Compared after lower-casing, so entries must stay lower case.
        /// </summary>
        private static readonly HashSet<string> c_webClientExtensions = new HashSet<string> { ".mmap", ".mdeck" };

        public static bool IsSupportedByWebAppClient(string filename)
        {
            // A name with no extension, or null, yields an empty string and is reported
            // unsupported.
            var ext = Path.GetExtension(filename)?.ToLower() ?? string.Empty;
            return c_webClientExtensions.Contains(ext);
        }

        /// <summary>
        /// Creates the URL.
        /// </summary>
        /// <param name="hostname">The hostname.</param>
        /// <param name="scheme">The scheme.</param>
        /// <returns>formatted URL</returns>
        public static string CreateUrl(string hostname, string scheme = "", Dictionary<string, string> getParams = null)
        {
            return CreateUrl(new string[] { hostname }, scheme, getParams);
        }

        /// <summary>
        /// Creates the URL.
        /// </summary>
        /// <param name="segments">The URL segments.</param>
        /// <param name="scheme">The URL scheme to use.</param>
        /// <returns>URL if segments valid, else an empty string</returns>
        public static string CreateUrl(IEnumerable<string> segments, string scheme = "", Dictionary<string, string> getParams = null)
        {
            // Stays null until the first non-empty segment, so the scheme is prefixed only once
            // and empty segments never create a leading slash.
            StringBuilder sb = null;
            try
            {
                foreach (var seg in segments)
                {
                    if (!string.IsNullOrEmpty(seg))
                    {
                        if (sb == null)
                        {
                            sb = new StringBuilder(string.IsNullOrEmpty(scheme) ? string.Empty :
                                (!scheme.EndsWith(@"://") ?
                                    Uri.EscapeDataString(scheme) + @"://" :
                                    Uri.EscapeDataString(scheme.Substring(0, scheme.Length - 3)) + @"://"));
                            sb.Append(Uri.EscapeDataString(seg));
                        }
                        else
                        {
                            sb.Append(@"/" + Uri.EscapeDataString(seg));
                        }
                    }
                }
                // Query parameters are added only when at least one segment produced output.
                if (sb?.Length > 0 && getParams != null)
                {
                    char separator = '?';
                    foreach (var param in getParams)
                    {
                        // Parameters with an empty key or null value are skipped without consuming
                        // the '?'. Example: {a:"1", b:null, c:"2"} gives "?a=1&c=2".
                        if (!string.IsNullOrEmpty(param.Key) && param.Value != null)
                        {
                            sb.Append($"{separator}{Uri.EscapeDataString(param.Key)}={Uri.EscapeDataString(param.Value)}");
                            if (separator == '?') //once we add the first parameter swap out the separator
                                separator = '&';
                        }
                    }
                }
            }
            catch
            {
                // Any failure, such as null segments or an over-long string for escaping, makes
                // the result an empty string instead of an exception.
                sb = null;
            }
            return sb?.ToString() ?? string.Empty;
        }

        /// <summary>
        /// Escapes the specified filename according to RFC3987.
        /// </summary>
        /// <param name="stringToEscape">
        /// The string to be escaped.
        /// </param>
        /// <returns>
        /// String with the characters that are specified non-reserved in RFC3987 escaped to support unicode.
        /// </returns>
        /// <remarks>
        /// <para>See here for more information: http://www.ietf.org/rfc/rfc3987.txt </para>
        /// <para>See also here for why unreserved and reserved characters need to be escaped:
        /// https://developer.mozilla.org/en/Core_JavaScript_1.5_Reference/Global_Objects/encodeURIComponent
        /// "encodeURIComponent escapes all characters except the following: alphabetic, decimal digits, (  ) ' - _ - ! . ~"</para>
        /// <para>More information about why reserved characters need to be escaped: http://en.wikipedia.org/wiki/Percent-encoding </para>
        /// </remarks>
        public static string EscapeDataStringRfc3987(string stringToEscape)
        {
            // Uri.EscapeDataString may leave these five characters unescaped, so they are replaced
            // afterwards to match encodeURIComponent-style output. Example: "a(b)" becomes
            // "a%28b%29".
            return Uri.EscapeDataString(stringToEscape).Replace(@"(", @"%28").Replace(@")", @"%29")
                .Replace(@"!", @"%21").Replace(@"*", @"%2A").Replace(@"'", @"%27");
        }

        /// <summary>
        /// Unescapes the specified filename according to RFC3987.
        /// </summary>
        /// <param name="stringToUnescape">
        /// String to unescape.
        /// </param>
        /// <returns>
        /// The scape with escaped characters now expanded.
        /// </returns>
        /// <remarks>
        /// See remarks for <see cref="EscapeDataStringRfc3987"/> for details about why characters were escaped.
        /// </remarks>
        public static string UnescapeDataStringRfc3987(string stringToUnescape)
        {
            // Unescaping runs first, so the later replacements only affect "%28"-style sequences
            // that were doubly escaped in the input.
            return Uri.UnescapeDataString(stringToUnescape).Replace(@"%28", "(").Replace(@"%29", ")")
                .Replace(@"%21", "!").Replace(@"%2A", "*").Replace(@"%27", "'");
        }

        /// <summary>
        /// Checks a file out, uploads it and checks it back in.
        /// </summary>
        public static async Task<RemoteFile> CheckOutUploadCheckInFileAsync(IRemoteFilePlace remotePlace, string path, string fileId, IRemoteRequestHost host = null)
        {
            RemoteFile res = null;
            bool checkedOut = false;
            try
            {
                // The file is checked out only when no one holds it; if it is already checked out
                // to the current user, it is uploaded without a check-out and left checked out.
                if (remotePlace.IsCheckOutSupported)
                {
                    var info = await remotePlace.GetFileInfoAsync(fileId, RemoteItem.EmjFields.Lock | RemoteItem.EmjFields.CheckOut, host);
                    if (info == null)
                        throw new Exception(Resources.ErrorItemNotFound);
                    bool isCheckedOut = info.CheckedOut?.IsCheckedOut ?? false;
                    bool isCheckedOutToUs = info.CheckedOut?.IsCheckedOutByCurrentUser ?? false;
                    if (isCheckedOut && !isCheckedOutToUs)
                        throw new Exception(Resources.ErrorCheckedOutByOtherUser);
                    else if (!isCheckedOut)
                        checkedOut = await remotePlace.CheckOutFileAsync(fileId, host);
                }
                res = await remotePlace.UploadFileAsync(path, fileId, host);
                if (res == null)
                    throw new Exception(Resources.ErrorUploadSessionFailed);
                if (checkedOut)
                {
                    res = await remotePlace.CheckInFileAsync(fileId, string.Empty, host);
                    if (res == null)
                        throw new Exception(Resources.ErrorGeneralException);
                    // Check-in returns a result that is replaced by a fresh read with all fields,
                    // so callers see the post-check-in state.
                    res = await remotePlace.GetFileInfoAsync(fileId, RemoteItem.EmjFields.All, host);
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown without discarding the check-out.
                throw;
            }
            catch (Exception)
            {
                // Only a check-out taken by this call is discarded on failure; a pre-existing one
                // is left alone.
                if (checkedOut)
                    await remotePlace.DiscardCheckOutAsync(fileId, host);
                throw;
            }
            return res;
        }

        /// <summary>
        /// Ensures that we don't run afoul of the file length limits supported by server apps.
        /// Files are trimmed to the maximum filename length (including the extension).
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        internal static string TrimFilenameLength(string filename)
        {
            filename = filename ?? string.Empty;
            var extension = Path.GetExtension(filename);
            // The base name is cut so that name plus extension fits MaxFilenameLength; the
            // extension itself is never shortened.
            filename = Path.GetFileNameWithoutExtension(filename).Truncate(RemoteConstants.MaxFilenameLength - extension.Length);
            filename = filename.AddExtension(extension);

            return filename;
        }
    }
}
