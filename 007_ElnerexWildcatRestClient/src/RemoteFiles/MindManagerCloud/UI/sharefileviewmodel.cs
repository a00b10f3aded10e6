/*
 * View model for the share-file dialog, turning a file id, a language and a desktop server client
 * into the address of the web share page. Each of the three settable properties raises its own
 * change notification and, through the overridden NotifyPropertyChanged, one for ShareUri as well,
 * so a binding on ShareUri refreshes whenever any input changes. ShareUri is rebuilt on every
 * read.
 */
using System;
using System.Collections.Specialized;
using System.Runtime.CompilerServices;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.ViewModels;
using Elnerex.Wildcat.RestClient.InnovationCloud;
using Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
    public class ShareFileViewModel : ObservableModel
    {
        private IDesktopServerClient m_desktopServerClient;

        public IDesktopServerClient DesktopServerClient
        {
            get => m_desktopServerClient;
            set
            {
                // Setting an equal value raises no notification.
                if (m_desktopServerClient != value)
                {
                    m_desktopServerClient = value;
                    NotifyPropertyChanged();
                }
            }
        }

        private string m_fileId = string.Empty;

        public string FileId
        {
            get => m_fileId;
            set
            {
                if (m_fileId != value)
                {
                    m_fileId = value;
                    NotifyPropertyChanged();
                }
            }
        }

        private string m_lang = string.Empty;

        public string Lang
        {
            get => m_lang;
            set
            {
                if (m_lang != value)
                {
                    m_lang = value; 
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Returns null while DesktopServerClient is unset.
        /// </summary>
        public Uri ShareUri => BuildShareUri();

        private string c_shareDialogPath = "ShareFile/index.html";

        public ShareFileViewModel()
        {
        }

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);

            // The nested call for ShareUri reaches no case here, so it stops after one extra
            // notification.
            switch(propertyName)
            {
                case nameof(FileId):
                case nameof(Lang):
                case nameof(DesktopServerClient):
                    NotifyPropertyChanged(nameof(ShareUri));
                    break;
            }
        }

        private Uri BuildShareUri()
        {
            if (DesktopServerClient == null)
                return null;

            // Keys come from CloudApi, and the token is read from the client each time, so a
            // refreshed token shows up in the next read of ShareUri.
            var shareQueryPath = new NameValueCollection
            {
                {CloudApi.FileId, FileId},
                {CloudApi.IdToken, DesktopServerClient.IdToken},
                {CloudApi.Lang, Lang}
            };

            // The page path is appended to the client's canvas base URL before the query is added,
            // using the Overwrite style for repeated keys.
            return new UriBuilder(DesktopServerClient.BaseCanvasUrl)
                .AddPath(c_shareDialogPath)
                .AddQuery(shareQueryPath, UriPath.MultipleValuesStyle.Overwrite)
                .Uri;
        }
    }
}
