using Elnerex.RemoteData;
using Elnerex.Wildcat.RestClient.RemoteData.O365Int;
using System;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class RemoteDataSourceTypesRegistry
    {
        public RemoteDataSourceTypesRegistry(IApplicationHost host)
        {
            AddSourceType(new JiraDataSourceType(host));
            AddSourceType(new TodoDataSourceType(host));
            AddSourceType(new PlannerDataSourceType(host));
        }

        public IReadOnlyDictionary<string, IRemoteDataSourceType> ClientTypes
        {
            // Exposed read-only; registration happens only in the constructor.
            get { return m_typesDictionary; }
        }

        private void AddSourceType(IRemoteDataSourceType sourceType)
        {
            // Dictionary.Add throws ArgumentException when two types share a TypeUri, which fails
            // the constructor.
            m_typesDictionary.Add(sourceType.TypeUri, sourceType);
        }

        private Dictionary<string, IRemoteDataSourceType> m_typesDictionary = new Dictionary<string, IRemoteDataSourceType>();
    }
}
