/*
 * Backs two rename dialogs and a few small data helpers. The query and connection view models each
 * copy the bound model's name into a read-only display property, and offer a command that trims
 * the typed text. The command writes the result back to the model object itself, then calls
 * RequestClose(true). Only the query dialog rejects names already used by its sibling queries, and
 * it shows a message box through its dialog service when it does. Static helpers read text or html
 * values from JSON tokens, join and split dot-delimited escaped id paths, and read the OData etag
 * from Graph entities.
 */
using Microsoft.Graph;
using Microsoft.Graph.Models;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Commands;
using Elnerex.UI.WPF.Converters;
using Elnerex.UI.WPF.ViewModels;
using System.Linq.Expressions;
using System.Security.Cryptography;
using Elnerex.Wildcat.RestClient;
using System.Windows;
using Elnerex.Wildcat.RestClient.Properties;
using Microsoft.Kiota.Abstractions;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    // base view models

    public class BaseRenameQueryViewModel : BaseWindowViewModel
    {
        /// <summary>
        /// Sibling queries; only consulted when checking the new name for duplicates.
        /// </summary>
        IEnumerable<IBaseQuery> m_queries;
        IBaseQuery m_query;

        public string DialogTitle { get; set; } = string.Empty;

        Elnerex.UI.WPF.ViewModels.ImageSourceViewModel m_queryImageSource = new Elnerex.UI.WPF.ViewModels.ImageSourceViewModel();

        string m_queryName = string.Empty;

        public BaseRenameQueryViewModel()
        {
            InitializeCommands();
        }

        public Elnerex.UI.WPF.ViewModels.ImageSourceViewModel QueryImageSource
        {
            get { return m_queryImageSource; }
            set
            {
                if (!object.ReferenceEquals(m_queryImageSource, value))
                {
                    m_queryImageSource = value;
                    NotifyPropertyChanged("QueryImageSource");
                }
            }
        }

        public IEnumerable<IBaseQuery> Queries
        {
            get { return m_queries; }
            set
            {
                if (!EnumerableEqualityUtilities.Equals(m_queries, value))
                {
                    m_queries = value;
                    NotifyPropertyChanged("Queries");
                }
            }
        }
        public IBaseQuery Query
        {
            get { return m_query; }
            set
            {
                if (!object.ReferenceEquals(m_query, value))
                {
                    m_query = value;
                    NotifyPropertyChanged("Query");

                    // Keeps the displayed name in step with whichever query is bound.
                    QueryName = m_query.Name;
                }
            }
        }
        public string QueryName
        {
            get { return m_queryName; }
            private set
            {
                if (m_queryName != value)
                {
                    m_queryName = value;
                    NotifyPropertyChanged("QueryName");
                }
            }
        }

        internal IDialogService DialogService { get; set; }

        public ICommand RenameQueryCommand { get; private set; }

        /// <summary>
        /// Runs only for a non-blank string, compares the trimmed text with the other queries'
        /// names, and renames the bound query only when no clash is found.
        /// </summary>
        async void DoRenameQueryCommandAsync(object obj)
        {
            if (!CanRenameQueryCommand(obj)) return;

            string name = ((string)obj).Trim();
            // The bound query is skipped by Id, so "Sales" can become "SALES", but " sales " is
            // trimmed and then matches a sibling named "Sales" regardless of case. When Queries is
            // null, the comparison yields null, not true, and no check is made.
            if (Queries?.Where(q => q.Id != m_query.Id).Any(q => q.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) == true)
            {
                // On a clash the method returns after the message, so the model keeps its old name
                // and RequestClose is not called.
                await DialogService?.ShowMessageBoxAsync(Properties.Resources.ErrorQueryDuplicateName, DialogTitle, MessageBoxButton.OK);
                return;
            }

            // The new name is written to the query object itself, so any other holder of that
            // object sees the change at once.
            Query.Name = name;
            QueryName = name;
            RequestClose(true);
        }

        /// <summary>
        /// Non-string or whitespace-only parameters give false, so "   " trims to "" and the
        /// command stays disabled.
        /// </summary>
        bool CanRenameQueryCommand(object obj) => !string.IsNullOrEmpty((obj as string ?? string.Empty).Trim());

        void InitializeCommands()
        {
            RenameQueryCommand = new RelayCommand(new Action<object>(DoRenameQueryCommandAsync), CanRenameQueryCommand);
        }
    }

    public class BaseRenameConnectionViewModel : BaseWindowViewModel
    {
        IBaseDataClientBase m_client;

        Elnerex.UI.WPF.ViewModels.ImageSourceViewModel m_clientImageSource = new Elnerex.UI.WPF.ViewModels.ImageSourceViewModel();

        string m_connectionName = string.Empty;

        public BaseRenameConnectionViewModel()
        {
            InitializeCommands();
        }

        public Elnerex.UI.WPF.ViewModels.ImageSourceViewModel ClientImageSource
        {
            get { return m_clientImageSource; }
            set
            {
                if (!object.ReferenceEquals(m_clientImageSource, value))
                {
                    m_clientImageSource = value;
                    NotifyPropertyChanged("ClientImageSource");
                }
            }
        }

        public IBaseDataClientBase Client
        {
            get { return m_client; }
            set
            {
                if (object.ReferenceEquals(m_client, value) == false)
                {
                    m_client = value;
                    NotifyPropertyChanged("Client");
                    // Keeps the displayed name in step with the newly bound client.
                    ConnectionName = value.Name;
                }
            }
        }

        public string ConnectionName
        {
            get { return m_connectionName; }
            private set
            {
                if (m_connectionName != value)
                {
                    m_connectionName = value;
                    NotifyPropertyChanged("ConnectionName");
                }
            }
        }

        public ICommand RenameConnectionCommand { get; private set; }

        /// <summary>
        /// Unlike query renaming, no duplicate-name check is made here; any non-blank trimmed text
        /// is accepted.
        /// </summary>
        void DoRenameConnectionCommand(object obj)
        {
            if (!CanRenameConnectionCommand(obj)) return;

            var name = ((string)obj).Trim();
            Client.Name = name;
            ConnectionName = name;
            RequestClose(true);
        }
        bool CanRenameConnectionCommand(object obj) => !string.IsNullOrEmpty((obj as string ?? string.Empty).Trim());

        void InitializeCommands()
        {
            RenameConnectionCommand = new RelayCommand(new Action<object>(DoRenameConnectionCommand), CanRenameConnectionCommand);
        }
    }

    // base data models

    static class BaseMappingUtilities
    {
        internal static JValue GetTextValue(JToken value) => GetPropertyValue(value, "text");

        internal static JValue GetHtmlValue(JToken value) => GetPropertyValue(value, "html");

        static JValue GetPropertyValue(JToken value, string propertyName)
        {
            // For an object, the named property is returned only when it is a JValue, otherwise
            // null; a bare JValue comes back as is. For example {"text":"a"} and "a" both give the
            // value "a".
            return value is JObject ? value[propertyName] as JValue : value as JValue;
        }
    }

    static class BaseTopicUtilities
    {
        const string c_delimeter = ".";

        internal static string BuildComplexId(params string[] ids) => BuildComplexId((IEnumerable<string>)ids);
        internal static string BuildComplexId(IEnumerable<string> ids)
        {
            // Segments after the first null or empty id are dropped, so ("nb", "", "p") gives "nb"
            // and ("a b", "c") gives "a%20b.c". With no ids, or an empty first id, nothing is left
            // to aggregate, and Aggregate throws InvalidOperationException.
            return ids.TakeWhile(e => !string.IsNullOrEmpty(e)).Select(e => Uri.EscapeDataString(e)).Aggregate((current, segment) => current + c_delimeter + segment);
        }

        /// <summary>
        /// Inverse of BuildComplexId: "a%20b.c" splits to ["a b", "c"], and the list is
        /// materialized at once.
        /// </summary>
        internal static IEnumerable<string> ParseComplexId(string complexId) => complexId.Split(new[] { c_delimeter }, StringSplitOptions.None).Select(e => Uri.UnescapeDataString(e)).ToList();
    }

    static class GraphModelExtensions
    {
        internal static string GetETag(this Entity entity)
        {
            string eTag = null;
            // Returns null when the entity carries no "@odata.etag" entry in AdditionalData.
            if (entity.AdditionalData.TryGetValue("@odata.etag", out object value))
                eTag = value.ToString();
            return eTag;
        }
    }
}
