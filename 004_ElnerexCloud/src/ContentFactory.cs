/*
 * Builds the bodies the client sends: UTF-8 JSON strings for the token, logout and license calls,
 * and multipart form data for captures. Multipart parts are added in a fixed order: link, note,
 * source, text, type, then the attachment and the recipient id. Empty or null text fields are left
 * out.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json.Linq;

namespace Elnerex.Cloud
{
    internal class ContentFactory
    {
        internal StringContent CreateStringContent(JObject jObject)
        {
            return new StringContent(jObject.ToString(), Encoding.UTF8, Constants.MediaTypeJson);
        }
        /// <summary>
        /// A null string becomes an empty body instead of throwing.
        /// </summary>
        internal StringContent CreateStringContent(string content, string mediaType = Constants.MediaTypeJson)
        {
            return new StringContent(content ?? string.Empty, Encoding.UTF8, mediaType);
        }
        internal MultipartFormDataContent CreateMultipartFormDataContent(CaptureItem item, Stream stream = null, CollaborateItem recipient = null)
        {
            var multiPartContent = new MultipartFormDataContent();

            if (!string.IsNullOrEmpty(item.Link))
            {
                multiPartContent.Add(CreateStringContent(item.Link, Constants.MediaTypeText), Constants.FieldLink);
            }

            if (!string.IsNullOrEmpty(item.Note))
            {
                multiPartContent.Add(CreateStringContent(item.Note, Constants.MediaTypeText), Constants.FieldNote);
            }

            if (!string.IsNullOrEmpty(item.Source))
            {
                multiPartContent.Add(CreateStringContent(item.Source, Constants.MediaTypeText), Constants.FieldSource);
            }

            if (!string.IsNullOrEmpty(item.Text))
            {
                multiPartContent.Add(CreateStringContent(item.Text, Constants.MediaTypeText), Constants.FieldText);
            }

            if (!string.IsNullOrEmpty(item.Type))
            {
                multiPartContent.Add(CreateStringContent(item.Type, Constants.MediaTypeText), Constants.FieldType);
            }

            if (stream != null)
            {
                // The item's Attachment name is used first, then the name of a FileStream's file,
                // then the word Attachment. Example: with no Attachment and a FileStream on
                // dir/shot.png, the name is shot.png; with a MemoryStream, it is Attachment.
                string filename = string.IsNullOrEmpty(item.Attachment) ? Path.GetFileName((stream as FileStream)?.Name) ?? "Attachment" : item.Attachment;
                string contentDisposition = $"form-data; name=\"{Constants.FieldAttachment}\"; filename=\"{filename}\"";
                var streamContent = new StreamContent(stream);
                // The header is built by hand, and each UTF-8 byte becomes one char, so é is
                // stored as the two chars Ã and ©.
                streamContent.Headers.Add("Content-Disposition", new string(Encoding.UTF8.GetBytes(contentDisposition).Select(b => (char)b)
                    .ToArray()));
                multiPartContent.Add(streamContent);
            }

            if (recipient != null)
            {
                // The recipient's id goes under user_id or team_id, according to its type.
                multiPartContent.Add(CreateStringContent(recipient.Id, Constants.MediaTypeText), recipient.GetFieldIdName());
            }

            return multiPartContent;
        }
    }
}
