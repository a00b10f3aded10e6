/*
 * Describes one remote data source type: its type URI, name, image streams and client type,
 * whether each connection type is enabled, command and feedback names, a single-assignee flag, and
 * checking and building asset URIs.
 */
using System;
using System.IO;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IRemoteDataSourceType
    {
        string TypeUri { get; }
        string Name { get; }
        Stream ImageStream { get; }
        Stream BigImageStream { get; }
        Type ClientType { get; }
        bool IsEnabled(EmjRemoteConnectionType remoteConnectionType);
        string GetCommandName(EmjRemoteDataCommand remoteDataCommand);
        string GetFeedbackName(EmjRemoteConnectionType remoteConnectionType);
        bool IsResourceSingleAssigneeOnly { get; }
        bool IsAssetUri(string uri);
        string BuildAssetUri(string sourceId, string asset);
    }
}
